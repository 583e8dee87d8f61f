-- Sample markup rows; load after src/markup.sql. One header with a markup layer, a change layer and a new-item layer.
INSERT INTO T_MARKUP_HEADER (UID, DESCRIPTION, USERNAME, LOGONNAME, CHUID, STATE)
VALUES ('3c5e1a2b-7d4f-4e21-9a6b-0c1d2e3f4a01', 'Begehung Süd', 'Anna Berg', 'aberg', 0, 'OPEN');

INSERT INTO T_MARKUP_LAYER (UID, HEADER_UID, DWG_NAME, DWF_NAME, LAYER_NAME, DATA, STATE, CHUID, IS_CHANGE, IS_COPY, IS_NEW, COMMENT, SORT_NUMBER)
VALUES ('3c5e1a2b-7d4f-4e21-9a6b-0c1d2e3f4a11', '3c5e1a2b-7d4f-4e21-9a6b-0c1d2e3f4a01', 'example/sample/plan.dwg', '', 'Markierungen',
        CAST('<layer><polyline points="95,45 105,45 105,55 95,55" closed="1" filled="0"/><circle x="140" y="50" radius="2" filled="1"/><text x="96" y="58" height="1.5" rotation="0" scaled="1">Mast prüfen</text></layer>' AS BLOB),
        'OPEN', 0, 0, 0, 0, '', 1);

INSERT INTO T_MARKUP_LAYER (UID, HEADER_UID, DWG_NAME, DWF_NAME, LAYER_NAME, DATA, STATE, CHUID, IS_CHANGE, IS_COPY, IS_NEW, COMMENT, SORT_NUMBER)
VALUES ('3c5e1a2b-7d4f-4e21-9a6b-0c1d2e3f4a12', '3c5e1a2b-7d4f-4e21-9a6b-0c1d2e3f4a01', 'example/sample/plan.dwg', '', 'Änderungen',
        CAST('<layer><change kind="group" handle="1A3" oldx="100" oldy="50" newx="104" newy="53"/><change kind="group" handle="2B0" oldrotation="0" newrotation="45"/><change kind="group" handle="2B0" property="NR" newvalue="18a"/><change kind="icon" handle="3C0" deleted="1"/></layer>' AS BLOB),
        'OPEN', 0, 1, 0, 0, '', 2);

INSERT INTO T_MARKUP_LAYER (UID, HEADER_UID, DWG_NAME, DWF_NAME, LAYER_NAME, DATA, STATE, CHUID, IS_CHANGE, IS_COPY, IS_NEW, COMMENT, SORT_NUMBER)
VALUES ('3c5e1a2b-7d4f-4e21-9a6b-0c1d2e3f4a13', '3c5e1a2b-7d4f-4e21-9a6b-0c1d2e3f4a01', 'example/sample/plan.dwg', '', 'Neue Elemente',
        CAST('<layer><newitem sourcedwg="symbols.dwg" block="TRAFO" layer="NETZ" x="160" y="50" scalex="1" scaley="1" rotation="0" minx="-2" miny="-2" maxx="2" maxy="2"><attribute tag="NAME" x="0" y="2.5" height="0.5" widthfactor="1" rotation="0"/><value tag="NAME">T 12</value></newitem></layer>' AS BLOB),
        'OPEN', 0, 0, 0, 1, '', 3);
