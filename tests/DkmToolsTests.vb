' One test per command, through the plug-in's own code, then the rules and error paths they rest on.
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.TORTERIOTools

Public Class DkmToolsTests

    ''' <summary>
    ''' An ENTITIES section with a LINE and a TEXT, each carrying a 330 pair, once written "330" and
    ''' once " 330", then EOF. The DXF reader turns it into 2 objects. The TEXT value has a
    ''' non-ASCII letter that must come through reduction unchanged.
    ''' </summary>
    Private Const Entities As String = "  0" & vbCrLf & "SECTION" & vbCrLf & "  2" & vbCrLf & "ENTITIES" & vbCrLf & "  0" & vbCrLf & "LINE" & vbCrLf & "330" & vbCrLf & "1F" & vbCrLf & "  8" & vbCrLf & "0" & vbCrLf & "  0" & vbCrLf & "TEXT" & vbCrLf & " 330" & vbCrLf & "2A" & vbCrLf & "  1" & vbCrLf & "Grundstück +1,5" & vbCrLf & "  0" & vbCrLf & "ENDSEC" & vbCrLf & "  0" & vbCrLf & "EOF" & vbCrLf
    ''' <summary>
    ''' A HEADER section alone. A file holding only this has no ENTITIES section, so the DXF reader
    ''' throws on it. The tests use such a file as the unreadable "ohne.dxf".
    ''' </summary>
    Private Const Header As String = "  0" & vbCrLf & "SECTION" & vbCrLf & "  2" & vbCrLf & "HEADER" & vbCrLf & "  0" & vbCrLf & "ENDSEC" & vbCrLf
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test writes into its own random temp
    ''' folder.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Doc As Document = New Document()

    Public Sub New()
        ' Each test makes its fresh Document the active one, so model space counts start at 0 and
        ' do not carry over from other tests.
        Core.Application.MdiActiveDocument = Doc
    End Sub

    Private Function WriteFile(ByVal Name As String, ByVal Text As String) As String
        Dim FileName As String = Path.Combine(Folder, Name)
        File.WriteAllText(FileName, Text)
        Return FileName
    End Function

    ''' <summary>
    ''' Starts the host as a separate mono process with the plug-in assembly as its argument. Input
    ''' gives one command or prompt answer per line. Closing standard input makes the host's
    ''' ReadLine return Nothing, which ends its loop and the process.
    ''' </summary>
    Private Function RunHost(ByVal Input As String) As String
        Dim Info As New Diagnostics.ProcessStartInfo("mono", """" & GetType(Document).Assembly.Location & """ """ & GetType(DkmTools).Assembly.Location & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using Host As Diagnostics.Process = Diagnostics.Process.Start(Info)
            Host.StandardInput.Write(Input)
            Host.StandardInput.Close()
            ' Output is read to the end before WaitForExit, so a full output pipe cannot block the
            ' host while the test waits for it to exit.
            Dim Output As String = Host.StandardOutput.ReadToEnd()
            Host.WaitForExit()
            Return Output
        End Using
    End Function

    Private Function Captured(ByVal Action As Action) As String
        Dim Out As TextWriter = Console.Out, Writer As New StringWriter()
        Console.SetOut(Writer)
        Try
            Action()
        Finally
            ' Restored in Finally, so an Assert failing inside Action does not leave the console
            ' redirected for later tests.
            Console.SetOut(Out)
        End Try
        Return Writer.ToString()
    End Function

    <Fact>
    Public Sub HostLoadsPlugInAndImportsFolder()
        WriteFile("a.dxf", Header & Entities)
        WriteFile("b.dxf", Header & Entities)
        WriteFile("c.EntOnly.dxf", Entities)
        ' The folder line answers the folder prompt that the command reads through
        ' Editor.GetString.
        Dim Output As String = RunHost("TORTERIO_DkmsIN" & vbLf & Folder & vbLf)
        Assert.Contains("TORTERIOCalsaTro geladen", Output)
        Assert.Contains("importing " & Path.Combine(Folder, "b.dxf"), Output)
        Assert.DoesNotContain("c.EntOnly.dxf", Output)
        ' Expected count: a.dxf and b.dxf give 2 entities each, 2 + 2 = 4. The third file, named
        ' *.EntOnly.dxf, must not be imported at all.
        Assert.Contains("Modellbereich: 4 Objekte", Output)
    End Sub

    <Fact>
    Public Sub DkmsINReportsCancelBadFolderEmptyFolderAndFailedFile()
        Dim Empty As String = Directory.CreateDirectory(Path.Combine(Folder, "leer")).FullName
        WriteFile("ohne.dxf", Header)
        ' Four runs of the command: a folder that does not exist, the empty "leer" folder, and
        ' Folder, whose ohne.dxf fails to read. The last run has no answer line, so GetString hits
        ' end of input and returns Cancel, giving the "abgebrochen" message.
        Dim Output As String = RunHost("TORTERIO_DkmsIN" & vbLf & Path.Combine(Folder, "fehlt") & vbLf & "TORTERIO_DkmsIN" & vbLf & Empty & vbLf & "TORTERIO_DkmsIN" & vbLf & Folder & vbLf & "TORTERIO_DkmsIN" & vbLf)
        Assert.Contains("Kein (gültiges) Verzeichnis angegeben", Output)
        Assert.Contains("Keine DXF-Dateien in angegebenem Verzeichnis vorhanden", Output)
        Assert.Contains("Fehler bei Datei " & Path.Combine(Folder, "ohne.dxf"), Output)
        Assert.Contains("Fehler beim Einlesen der Datei", Output)
        Assert.Contains("Verzeichniseingabe abgebrochen", Output)
    End Sub

    <Fact>
    Public Sub DkmINStopsAtLicenceCheck()
        Dim Caption As String = Nothing
        Dim LastID As Long = MessagesLastID(TORTERIOMessaging.MsgTypes.AllMsgTypes)
        ' This is a Windows Forms timer, so its Tick runs inside the modal message box's loop.
        ' There it closes the box that would otherwise block the command, and records the box's
        ' caption.
        Using Closer As New Timer With {.Interval = 200}
            AddHandler Closer.Tick, Sub()
                                        For Each Box As Form In Application.OpenForms
                                            ' Only the first open form is closed on each tick.
                                            Caption = Box.Text : Box.Close() : Exit For
                                        Next
                                    End Sub
            Closer.Start()
            Call New DkmToolsLoad.DkmToolsCommands().TORTERIO_DkmIN()
        End Using
        Assert.Equal("TORTERIO_DkmTools", Caption)
        ' The licence stop must neither store a message nor add anything to model space.
        Assert.Equal(LastID, MessagesLastID(TORTERIOMessaging.MsgTypes.AllMsgTypes))
        Assert.Equal(0, Doc.Database.ModelSpace.Count)
    End Sub

    <Fact>
    Public Sub InsertDkmImportsByCommandAndRestoresVariables()
        ' Non-default values are set so the assertions below prove insertDkm puts back EXPERT and
        ' INSUNITS after changing them.
        Core.Application.SetSystemVariable("EXPERT", 1)
        Core.Application.SetSystemVariable("INSUNITS", 4)
        Dim FileName As String = WriteFile("a.dxf", Header & Entities)
        Assert.True(DkmTools.insertDkm(Doc, Nothing, FileName, False, False, True))
        ' 2 objects: the LINE and the TEXT of Entities.
        Assert.Equal(2, Doc.Database.ModelSpace.Count)
        Assert.Equal(1, Core.Application.GetSystemVariable("EXPERT"))
        Assert.Equal(4, Core.Application.GetSystemVariable("INSUNITS"))
        ' No reduced EntOnly copy may be left beside the source file.
        Assert.False(File.Exists(Path.Combine(Folder, "a.EntOnly.dxf")))
    End Sub

    <Fact>
    Public Sub InsertDkmByComZoomsSkipsMissingAndFailsOnBadFile()
        Dim FileName As String = WriteFile("a.dxf", Header & Entities)
        Assert.Contains("Zoom Grenzen", Captured(Sub() Assert.True(DkmTools.insertDkm(Doc, Nothing, FileName, False, True, False))))
        Assert.Equal(2, Doc.Database.ModelSpace.Count)
        ' A file that does not exist still yields True and adds nothing; the count checked below
        ' stays 2.
        Assert.True(DkmTools.insertDkm(Doc, Nothing, Path.Combine(Folder, "fehlt.dxf"), False, False, False))
        Dim LastID As Long = MessagesLastID(TORTERIOMessaging.MsgTypes.AllMsgTypes)
        ' EXPERT is set to 2 before a failing import. The assertions after it check that the
        ' failure path still restores the variable, re-enables undo recording and leaves model
        ' space at 2.
        Core.Application.SetSystemVariable("EXPERT", 2)
        Assert.False(DkmTools.insertDkm(Doc, Nothing, WriteFile("ohne.dxf", Header), True, False, True))
        Assert.Equal(2, Core.Application.GetSystemVariable("EXPERT"))
        Assert.False(Doc.Database.UndoRecordingDisabled)
        Assert.Equal(2, Doc.Database.ModelSpace.Count)
        ' Only messages stored after LastID are shown, so the "Unbekannter Fehler" text must come
        ' from this failed import.
        Assert.Contains("Unbekannter Fehler", Captured(Sub() MessagesShow(LastID, TORTERIOMessaging.MsgTypes.AllMsgTypes, Nothing, False, False)))
    End Sub

    <Fact>
    Public Sub ReduceToEntitiesKeepsEntitiesWithout330Pairs()
        Dim Reduced As String = DkmTools.reduceToEntities(WriteFile("a.dxf", "  0" & vbCrLf & "SECTION" & vbCrLf & "  2" & vbCrLf & "HEADER" & vbCrLf & "  9" & vbCrLf & "$ACADVER" & vbCrLf & "  0" & vbCrLf & "ENDSEC" & vbCrLf & Entities), True)
        Assert.Equal(Path.Combine(Folder, "a.EntOnly.dxf"), Reduced)
        ' Only the ENTITIES section and the closing EOF pair remain. Both 330 pairs are dropped
        ' whatever their padding, while the other pairs keep their own padding, such as "  8".
        Assert.Equal("  0" & vbCrLf & "SECTION" & vbCrLf & "  2" & vbCrLf & "ENTITIES" & vbCrLf & "  0" & vbCrLf & "LINE" & vbCrLf & "  8" & vbCrLf & "0" & vbCrLf & "  0" & vbCrLf & "TEXT" & vbCrLf & "  1" & vbCrLf & "Grundstück +1,5" & vbCrLf & "  0" & vbCrLf & "ENDSEC" & vbCrLf & "  0" & vbCrLf & "EOF" & vbCrLf, File.ReadAllText(Reduced))
    End Sub

    <Fact>
    Public Sub ReduceToEntitiesGivesEmptyAndMessageForMissingFileOrNoEntities()
        Dim LastID As Long = MessagesLastID(TORTERIOMessaging.MsgTypes.AllMsgTypes)
        Assert.Equal("", DkmTools.reduceToEntities(Path.Combine(Folder, "fehlt.dxf"), True))
        Assert.Equal("", DkmTools.reduceToEntities(WriteFile("ohne.dxf", Header), True))
        ' Each of the two failures adds exactly one message, LastID + 2. No EntOnly file is
        ' written for the file without entities.
        Assert.Equal(LastID + 2, MessagesLastID(TORTERIOMessaging.MsgTypes.AllMsgTypes))
        Assert.False(File.Exists(Path.Combine(Folder, "ohne.EntOnly.dxf")))
    End Sub

    <Fact>
    Public Sub InsertTemplateDefinesBlockAndErasesReference()
        Dim Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = Doc.TransactionManager.StartTransaction()
        ' The path is padded with spaces and must still be found.
        Assert.True(DkmTools.insertTemplate(Doc, Trans, " " & WriteFile("Vorlage.dxf", Entities) & " "))
        ' The block is named "Vorlage", the file name without extension, and holds the file's 2
        ' entities.
        Assert.Equal(2, Doc.Database.Blocks("Vorlage").Count)
        ' Count skips erased objects, so 0 shows the reference that was added to model space has
        ' been erased.
        Assert.Equal(0, Doc.Database.ModelSpace.Count)
    End Sub

    <Fact>
    Public Sub InsertTemplateFailsWithMessageForMissingOrUnreadableTemplate()
        Dim Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = Doc.TransactionManager.StartTransaction()
        Dim LastID As Long = MessagesLastID(TORTERIOMessaging.MsgTypes.AllMsgTypes)
        Assert.False(DkmTools.insertTemplate(Doc, Trans, Path.Combine(Folder, "fehlt.dxf")))
        Assert.False(DkmTools.insertTemplate(Doc, Trans, WriteFile("ohne.dxf", Header)))
        Dim Shown As String = Captured(Sub() MessagesShow(LastID, TORTERIOMessaging.MsgTypes.AllMsgTypes, Nothing, False, False))
        Assert.Contains("Vorlagendatei existiert nicht", Shown)
        ' Each of the two failures leaves its own message among those stored after LastID.
        Assert.Contains("Fehler beim Einlesen der Vorlagendefinitionen", Shown)
    End Sub

    ''' <summary>
    ''' Subclassed only to reach the protected OnKeyDown. OnKeyDown raises KeyDown, which the form
    ''' handles.
    ''' </summary>
    Private Class StatusForm
        Inherits F_DkmImportStatus
        Public Sub Press(ByVal Key As Keys)
            OnKeyDown(New KeyEventArgs(Key))
        End Sub
    End Class

    <Fact>
    Public Sub StatusFormSetsESCPressedOnEscapeOnly()
        Using Status As New StatusForm()
            Status.Initialize(2)
            Status.setNextFile("a.dxf")
            ' A key other than Escape must leave the flag False.
            Status.Press(Keys.Enter)
            Assert.False(Status.ESCPressed)
            Status.Press(Keys.Escape)
            Assert.True(Status.ESCPressed)
        End Using
    End Sub

    <Fact>
    Public Sub GetDxfFilesSavesChosenFolderAndGivesNothingWhenCancelled()
        Dim FileName As String = WriteFile("a.dxf", Entities)
        Dim Choose As Boolean = True
        ' After 300 ms the tick either types FileName into the dialog and accepts it, or closes
        ' the dialog, depending on Choose.
        Using Chooser As New Timer With {.Interval = 300}
            AddHandler Chooser.Tick, Sub()
                                         For Each Dialog As Form In Application.OpenForms
                                             If Choose Then
                                                 ' Picks the first combo box of exactly the type
                                                 ' ComboBox, not a subclass, that is still empty, and
                                                 ' treats it as the file-name box.
                                                 Dialog.Controls.OfType(Of ComboBox).First(Function(Box) Box.GetType() Is GetType(ComboBox) AndAlso Box.Text = "").Text = FileName
                                                 Dialog.AcceptButton.PerformClick()
                                             Else
                                                 Dialog.Close()
                                             End If
                                             Exit For
                                         Next
                                     End Sub
            Chooser.Start()
            Assert.Equal({FileName}, DkmToolsLoad.DkmToolsCommands.getDxfFiles(Folder))
            ' The saved start folder is the directory of the chosen file, which is Folder.
            Assert.Equal(Folder, My.Settings.DkmIN_ImportPathPrevious)
            Choose = False
            ' A closed dialog does not return OK, so the function gives Nothing.
            Assert.Null(DkmToolsLoad.DkmToolsCommands.getDxfFiles(Folder))
        End Using
    End Sub

End Class
