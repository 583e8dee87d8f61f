''' <summary>
''' Does the host program's part: opens the drawing, sets the template folder, signs a cloud user in,
''' shows the panel in a window and calls Init.
''' Arguments: drawing file, connection string, template folder, cloud store folder.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim manager As Bricscad.ApplicationServices.DocumentCollection = Bricscad.ApplicationServices.Application.DocumentManager
        manager.MdiActiveDocument = manager.Open(args(0), False)
        EvmeLio.ELDATIAMarkupSettings.ELDATIAConfMarkUp_TemplateFolder = args(2)
        CloudServices.CloudServices.CurrentUser = New CloudServices.CloudUser With {.URL = args(3), .UserName = Environment.UserName, .Password = ""}
        Dim panel As New EvmeLio.UC_RedliningTree With {.Dock = DockStyle.Fill}
        Using window As New Form With {.Text = "Markups - " & args(0), .Width = 380, .Height = 520}
            window.Controls.Add(panel)
            If Not panel.Init(args(1)) Then Console.WriteLine("Init failed: " & args(1))
            Application.Run(window)
        End Using
    End Sub
End Module
