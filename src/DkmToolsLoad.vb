' The plug-in's load class, named by the ExtensionApplication attribute, and its command class,
' registered by the CommandClass attribute, with the settings that TORTERIO_DkmIN reads.
<Assembly: Autodesk.AutoCAD.Runtime.ExtensionApplication(GetType(TORTERIO.CalsaTro.DkmToolsLoad))>
<Assembly: Autodesk.AutoCAD.Runtime.CommandClass(GetType(TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands))>

Public Class DkmToolsLoad
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    ''' <summary>
    ''' Licence state of this copy. Registration is not part of this project: nothing sets it.
    ''' </summary>
    Public Shared ReadOnly pIsRegistered As Boolean = False

    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
        DkmTools.HMapDummyInit()
    End Sub

    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
    End Sub

    Public Class DkmToolsCommands

        <Autodesk.AutoCAD.Runtime.CommandMethod("TORTERIO_DkmIN")>
        Public Sub TORTERIO_DkmIN()
            DkmTools.TORTERIO_DkmIN()
        End Sub

        <Autodesk.AutoCAD.Runtime.CommandMethod("TORTERIO_DkmsIN")>
        Public Sub TORTERIO_DkmsIN()
            DkmTools.insertDkms(True)
        End Sub

        ''' <summary>
        ''' The configured template drawing.
        ''' </summary>
        Public Shared ReadOnly Property TemplateFile As String
            Get
                Return My.Settings.DkmIN_TemplateFile
            End Get
        End Property

        ''' <summary>
        ''' Lets the user choose DXF files, starting in StartFolder, and saves the chosen folder as
        ''' the next start; Nothing when the dialog is cancelled.
        ''' </summary>
        Public Shared Function getDxfFiles(ByVal StartFolder As String) As String()
            Using Dlg As New OpenFileDialog()
                Dlg.Multiselect = True
                Dlg.Filter = "DXF-Dateien (*.dxf)|*.dxf"
                Dlg.InitialDirectory = StartFolder
                If Dlg.ShowDialog() <> DialogResult.OK Then Return Nothing
                My.Settings.DkmIN_ImportPathPrevious = IO.Path.GetDirectoryName(Dlg.FileNames(0))
                My.Settings.Save()
                Return Dlg.FileNames
            End Using
        End Function

    End Class

End Class
