' Stand-in for the cloud document service: CloudServices.CloudServices, CloudServices.Dialogs and the
' document type ISH.BLL.Documents.Document. The service is a server that cannot be had; this store is a
' local folder named by the user's URL, with one sub-folder per HID. A document <id> is kept there as
' <id>.dat (its bytes) and <id>.xml (name, description, app id, type and reference). Sign-in is not
' rebuilt: Login accepts.

Namespace ISH.BLL.Documents
    Public Class Document
        Public Property Hid As String
        Public Property Name As String
        Public Property Description As String
        Public Property Data As Byte()
        Public Overrides Function ToString() As String
            Return Name & " - " & Description & " (" & Hid & ")"
        End Function
    End Class
End Namespace

Namespace CloudServices
    Public Class CloudUser
        Public Property URL As String
        Public Property UserName As String
        Public Property Password As String
    End Class

    Public Class CloudServices
        ''' <summary>Set by the host program; Nothing when nobody is signed in.</summary>
        Public Shared Property CurrentUser As CloudUser
        Friend ReadOnly Store As String

        Public Sub New(url As String)
            Store = url
        End Sub

        Public Function Login(user As String, password As String, extra As String) As Boolean
            Return True
        End Function

        ''' <summary>Keeps the document in the HID's folder; returns its new id, -1 when it cannot be written.</summary>
        Public Function UploadFile(data As Byte(), hid As String, fileName As String, description As String, appId As Integer, docType As Integer,
                                   reference As String, overwrite As Boolean, extra As String) As Integer
            Try
                Dim folder As String = IO.Path.Combine(Store, hid)
                If Not IO.Directory.Exists(folder) Then Return -1
                Dim id As Integer = 1 + IO.Directory.GetFiles(Store, "*.xml", IO.SearchOption.AllDirectories).Select(Function(f) CInt(Val(IO.Path.GetFileNameWithoutExtension(f)))).DefaultIfEmpty(0).Max
                IO.File.WriteAllBytes(IO.Path.Combine(folder, id & ".dat"), data)
                Call <document name=<%= fileName %> description=<%= description %> appid=<%= appId %> type=<%= docType %> reference=<%= reference %>/>.Save(IO.Path.Combine(folder, id & ".xml"))
                Return id
            Catch ex As IO.IOException
                Return -1
            End Try
        End Function

        ''' <summary>The store's documents of that app and type; throws when the store cannot be read.</summary>
        Friend Function Documents(appId As Integer, docType As Integer) As List(Of ISH.BLL.Documents.Document)
            Return (From f In IO.Directory.GetFiles(Store, "*.xml", IO.SearchOption.AllDirectories)
                    Let x = XElement.Load(f)
                    Where x.@appid = CStr(appId) AndAlso x.@type = CStr(docType)
                    Select New ISH.BLL.Documents.Document With {.Hid = IO.Path.GetFileName(IO.Path.GetDirectoryName(f)),
                        .Name = x.@name, .Description = x.@description, .Data = IO.File.ReadAllBytes(IO.Path.ChangeExtension(f, ".dat"))}).ToList
        End Function
    End Class

    Public NotInheritable Class Dialogs

        ''' <summary>Lists the store's documents of that app and type; the chosen one, Nothing on cancel.</summary>
        Public Shared Function GetDocumentDialog_SelectHID(cs As CloudServices, user As String, pw As String, appId As Integer, docType As Integer,
                                                           ByRef errResult As String, owner As IWin32Window) As ISH.BLL.Documents.Document
            Dim list As New ListBox With {.Height = 200}
            Try
                list.Items.AddRange(cs.Documents(appId, docType).ToArray)
            Catch ex As Exception
                errResult = ex.Message
                Return Nothing
            End Try
            If Ask("Dokument aus der Cloud", "Öffnen", owner, "Dokumente", list) Then Return list.SelectedItem
            Return Nothing
        End Function

        ''' <summary>Returns {name, description, hid, "True"} after the button, "False" last on cancel, Nothing when the store cannot be read.</summary>
        Public Shared Function GetSaveDialog(cs As CloudServices, user As String, pw As String, owner As IWin32Window, name As String, description As String, buttonText As String) As String()
            Dim hids As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            Try
                hids.Items.AddRange(IO.Directory.GetDirectories(cs.Store).Select(Function(d) IO.Path.GetFileName(d)).OrderBy(Function(d) d).ToArray)
            Catch ex As Exception
                Return Nothing
            End Try
            Dim nameBox As New TextBox With {.Text = name}, descriptionBox As New TextBox With {.Text = description}
            Dim done As Boolean = Ask("In Cloud bereitstellen", buttonText, owner, "Name", nameBox, "Beschreibung", descriptionBox, "HID", hids)
            Return {nameBox.Text, descriptionBox.Text, CStr(hids.SelectedItem), done.ToString}
        End Function

        ''' <summary>A modal dialog with a label above each control, the button and "Abbrechen".</summary>
        Private Shared Function Ask(title As String, buttonText As String, owner As IWin32Window, ParamArray fields As Object()) As Boolean
            Using f As New Form With {.Text = title, .Width = 420, .Height = 360, .StartPosition = FormStartPosition.CenterParent}
                Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
                For i As Integer = 0 To fields.Length - 1 Step 2
                    flow.Controls.Add(New Label With {.Text = fields(i), .AutoSize = True})
                    fields(i + 1).Width = 380
                    flow.Controls.Add(fields(i + 1))
                Next
                Dim ok As New Button With {.Text = buttonText, .DialogResult = DialogResult.OK, .AutoSize = True}
                Dim cancel As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel, .AutoSize = True}
                flow.Controls.AddRange({ok, cancel})
                f.Controls.Add(flow)
                f.AcceptButton = ok
                f.CancelButton = cancel
                Return f.ShowDialog(owner) = DialogResult.OK
            End Using
        End Function
    End Class
End Namespace
