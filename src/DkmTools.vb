' Imports cadastral DXF files into the active drawing by copying each one into a reduced file that
' keeps only its entity section, then loading that file with DXFIN or the COM Import call.
' TORTERIO_DkmIN is the main path: it checks registration, inserts the template's definitions in a
' transaction of their own, then imports each selected file while a status form shows progress and
' can cancel. insertDkms does a plainer batch over one directory inside a single transaction.
' Errors are collected through the shared messaging store, and each command shows only the
' messages added since it started, by comparing the last message ID before and after.
Public Class DkmTools

    ''' <summary>
    ''' Writes a load notice with the assembly name to the command line; any failure is
    ''' swallowed so that loading is never stopped by it.
    ''' </summary>
    Public Shared Sub HMapDummyInit()
        Try
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & My.Application.Info.AssemblyName & " geladen", True, True, True)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the path of the reduced file written, or an empty string if the source is
    ''' missing, cannot be read, has no ENTITIES text or cannot be written; each of these
    ''' failures also adds a message.
    ''' </summary>
    Public Shared Function reduceToEntities(ByVal FileName As String, ByVal AutoReplace_EntOnlyFile As Boolean) As String
        Dim RetVal As String = ""
        Dim ErrName As String = "TORTERIO.HMap.HMapDKM.reduceToEntities"

        If My.Computer.FileSystem.FileExists(FileName) Then
            ' Cuts the last four characters, taken to be the extension, and appends the
            ' suffix, e.g. C:\dkm\a.dxf becomes C:\dkm\a.EntOnly.dxf.
            Dim EntOnlyFile As String = Left(FileName, FileName.Length - 4) & ".EntOnly.dxf"
            Dim AutoReplace As Boolean = AutoReplace_EntOnlyFile
            Dim NewDirectory As String = My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName

            ' Prüfen, ob Schreibzugriff möglich ist
            Dim NoWriteAccess As Boolean = False
            ' Writing and then deleting a probe file is how write access to the source
            ' directory is tested; the Finally removes the probe even when the write fails
            ' partway.
            Dim TestDatei As String = My.Computer.FileSystem.CombinePath(NewDirectory, "00000000.dxf")
            Try
                My.Computer.FileSystem.WriteAllText(TestDatei, "TEST", False)
                NoWriteAccess = False
            Catch ex As Exception
                NoWriteAccess = True
            Finally
                If My.Computer.FileSystem.FileExists(TestDatei) Then My.Computer.FileSystem.DeleteFile(TestDatei)
            End Try

            ' Without write access, the reduced file keeps its name but goes into the user's
            ' temp directory.
            If NoWriteAccess Then
                Dim NewFileName As String = My.Computer.FileSystem.GetFileInfo(EntOnlyFile).Name
                NewDirectory = My.Computer.FileSystem.SpecialDirectories.Temp
                EntOnlyFile = My.Computer.FileSystem.CombinePath(NewDirectory, NewFileName)
            End If

            ' The user is asked only when the target already exists and auto-replace is off; a
            ' No answer skips writing and leaves the return value empty.
            If AutoReplace OrElse Not My.Computer.FileSystem.FileExists(EntOnlyFile) Then
                ' ohne entsprechende Meldung automatisch überschreiben oder nicht vorhanden
                AutoReplace = True
            Else
                AutoReplace = (MsgBox("Datei '" & EntOnlyFile & "' existiert bereits, überschreiben?", vbYesNo, "HMap-Frage") = vbYes)
            End If

            If AutoReplace Then
                Dim AllTextContent As String = ""
                Try
                    ' Lesen der Ursprungsdatei
                    Dim AllText As String = My.Computer.FileSystem.ReadAllText(FileName, System.Text.Encoding.Default)
                    ' The first occurrence of ENTITIES anywhere in the text marks the cut, so
                    ' everything from that word to the end of the file, including later
                    ' sections, is kept.
                    Dim EntitiesBegin As Integer = AllText.IndexOf("ENTITIES")
                    If EntitiesBegin >= 0 Then
                        AllTextContent = AllText.Substring(EntitiesBegin)
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Einlesen der Datei ('" & FileName & "')", ErrName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                End Try
                Try
                    ' Schreiben der Zieldatei
                    If AllTextContent.Length > 0 Then
                        ' Restores the group-code lines lost by the cut: "  0" SECTION, then "
                        ' 2" followed by the ENTITIES name that starts the kept text.
                        Dim AllText As String = "  0" & vbCrLf & "SECTION" & vbCrLf & "  2" & vbCrLf & AllTextContent

                        ' Normalises group code 330 written with a leading space, so the split
                        ' below only has to match the form without padding.
                        If AllText.IndexOf(vbCrLf & " 330" & vbCrLf) > 0 Then
                            ' zu spezielle Standard-DXF Texte wie "ACAD_PROXY_OBJECT.950" beim Import entfernen
                            AllText = Replace(AllText, vbCrLf & " 330" & vbCrLf, vbCrLf & "330" & vbCrLf)
                        End If

                        ' Splitting on the 330 group-code line removes that line. In every
                        ' later segment the first line, which is the 330 value, is dropped
                        ' too, so each 330 code/value pair leaves the file.
                        If AllText.IndexOf(vbCrLf & "330" & vbCrLf) > 0 Then
                            ' zu spezielle Standard-DXF Texte wie "ACAD_PROXY_OBJECT.950" beim Import entfernen
                            Dim Segments() As String = Split(AllText, vbCrLf & "330" & vbCrLf)
                            ' Sized for the worst case with no segment dropped; the unused
                            ' tail is trimmed after the loop.
                            Dim KeptSegments(Segments.GetLength(0) - 1) As String
                            Dim iKept As Integer = 0
                            For iSegment As Integer = Segments.GetLowerBound(0) To Segments.GetUpperBound(0)
                                ' The first segment is the text before any 330 code and is
                                ' kept unchanged.
                                If iSegment = 0 Then
                                    KeptSegments(iKept) = Segments(iSegment)
                                Else
                                    Dim Segment As String = Segments(iSegment)
                                    If Segment.IndexOf(vbCrLf) > 0 Then
                                        ' Mid is 1-based while IndexOf is 0-based, so adding 3
                                        ' skips the value and its CRLF: for "1F" & vbCrLf &
                                        ' "100…", IndexOf is 2 and Mid starts at 5, giving
                                        ' "100…".
                                        KeptSegments(iKept) = Mid(Segment, Segment.IndexOf(vbCrLf) + 3)
                                    Else
                                        ' A segment with no CRLF after its first character
                                        ' holds no later line, so the whole segment is dropped
                                        ' and its slot is reused by stepping the index back.
                                        iKept -= 1
                                    End If
                                End If
                                iKept += 1
                            Next
                            ' Shrinks the array to the iKept slots filled, so Join adds no empty
                            ' trailing lines; when nothing was dropped the size already fits.
                            If iKept < KeptSegments.GetLength(0) Then ReDim Preserve KeptSegments(iKept - 1)
                            ' Rejoining with CRLF puts back the line break that the split
                            ' consumed before each 330 code.
                            AllText = Join(KeptSegments, vbCrLf)
                        End If

                        ' The result is written in the system's default ANSI encoding and
                        ' replaces any existing file.
                        My.Computer.FileSystem.WriteAllText(EntOnlyFile, AllText, False, System.Text.Encoding.Default)
                        RetVal = EntOnlyFile
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Einlesen der Datei ('" & FileName & "')", ErrName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Schreiben der Datei ('" & EntOnlyFile & "')", ErrName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                End Try
            End If
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Datei existiert nicht ('" & FileName & "')", ErrName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Asks for a directory on the command line and imports every top-level *.dxf file in it
    ''' into the current document, all within one document lock and one transaction. ShowErrors
    ''' decides whether new messages are shown at the end.
    ''' </summary>
    Public Shared Sub insertDkms(ByVal ShowErrors As Boolean)
        ' Remembers the newest message ID, so that only messages added by this run are shown
        ' afterwards.
        Dim LastMsgID As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes)
        Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim AcadDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim TRact As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Try
            AcadDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

            Dim pOpts As Autodesk.AutoCAD.EditorInput.PromptStringOptions = New Autodesk.AutoCAD.EditorInput.PromptStringOptions("Verzeichnis mit DXF-Dateien angeben: ")
            pOpts.AllowSpaces = True
            ' AllowSpaces lets the user type paths that contain spaces; Escape or cancel leads
            ' to the "abgebrochen" branch.
            Dim pRes As Autodesk.AutoCAD.EditorInput.PromptResult = AcadDoc.Editor.GetString(pOpts)
            If pRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                Dim ImportVerzeichnis As String = pRes.StringResult
                If (Not IsNothing(ImportVerzeichnis)) AndAlso ImportVerzeichnis.Length > 0 AndAlso My.Computer.FileSystem.DirectoryExists(ImportVerzeichnis) Then
                    Dim FileColl As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(ImportVerzeichnis, FileIO.SearchOption.SearchTopLevelOnly, {"*.dxf"})
                    If (Not IsNothing(FileColl)) AndAlso FileColl.Count > 0 Then
                        AcadDocLock = AcadDoc.LockDocument
                        TRact = AcadDoc.TransactionManager.StartTransaction
                        For Each FileName As String In FileColl
                            ' Skips reduced files left by reduceToEntities, so they are not
                            ' imported a second time as if they were sources.
                            If Not FileName.ToUpper.EndsWith(".ENTONLY.DXF") Then
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "importing " & TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FileName, -1, "\"), True, False, True)
                                ' Files are passed unreduced, without zooming and through the
                                ' command path; a failure is reported on the command line and
                                ' the loop goes on with the next file.
                                If Not insertDkm(AcadDoc, TRact, FileName, False, False, True) Then
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Fehler bei Datei " & TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FileName, -1, "\"), True, False, True)
                                End If
                            End If
                        Next
                        ' Commits once after all files; an exception before this line leaves
                        ' the transaction uncommitted, and the Finally disposes it.
                        If Not IsNothing(TRact) Then TRact.Commit()
                    Else
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Keine DXF-Dateien in angegebenem Verzeichnis vorhanden", True, False, True)
                    End If
                Else
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Kein (gültiges) Verzeichnis angegeben", True, False, True)
                End If
            Else
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Verzeichniseingabe abgebrochen", True, False, True)
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler", "TORTERIO.HMap.HMapDKM.insertMultipleDkm", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
        Finally
            ' The transaction is disposed before the lock, the reverse of the order in which
            ' they were taken.
            If Not IsNothing(TRact) Then
                TRact.Dispose() : TRact = Nothing
            End If
            If Not IsNothing(AcadDocLock) Then
                AcadDocLock.Dispose() : AcadDocLock = Nothing
            End If
        End Try

        If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes) > LastMsgID AndAlso ShowErrors Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(LastMsgID, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, Nothing, False, False)
        End If

        ' Restores the command prompt after the messages written to the command line.
        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
    End Sub

    ''' <summary>
    ''' Imports one DXF file into AcadDoc, reducing it first unless DkmFileIsReduced is set. It
    ''' returns False when the reduction fails or an exception occurs during the import. A
    ''' file that does not exist is skipped and still returns True.
    ''' </summary>
    Public Shared Function insertDkm(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal DkmFileName As String, ByVal DkmFileIsReduced As Boolean, ByVal ZoomExtents As Boolean, Optional ByVal ImportViaLISP As Boolean = True) As Boolean
        Dim RetVal As Boolean = True

        If My.Computer.FileSystem.FileExists(DkmFileName) Then
            ' EXPERT and INSUNITS are overridden only for the import and restored in the
            ' Finally, even when the import fails.
            Dim Varible_EXPERT As Integer = CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("EXPERT"))
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("EXPERT", 5)

            Dim Varible_INSUNITS As Integer = CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("INSUNITS"))
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("INSUNITS", 6)

            Dim ReducedFile As String = DkmFileName
            Try
                ' When the reduction fails, ReducedFile is an empty string and nothing is
                ' imported.
                If Not DkmFileIsReduced Then ReducedFile = reduceToEntities(DkmFileName, True)
                If ReducedFile.Length = 0 Then Return False
                ' Undo recording is off only while the import runs; it is switched back on in
                ' the Finally.
                AcadDoc.Database.DisableUndoRecording(True)
                If ImportViaLISP Then
                    ' Backslashes become forward slashes in the path passed to DXFIN; the path
                    ' itself is unchanged.
                    Dim CmdParams() As Object = {"_.DXFIN", Replace(ReducedFile, "\", "/")}
                    AcadDoc.Editor.Command(CmdParams)
                Else
                    ' The COM path imports the file at the origin with scale 1 through the
                    ' document's IAcadDocument interface.
                    DirectCast(TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False), Autodesk.AutoCAD.Interop.IAcadDocument).Import(ReducedFile, New Double() {0, 0, 0}, 1)
                End If
                ' Zooms only when asked to and only when the document is the active one.
                If ZoomExtents AndAlso AcadDoc.IsActive Then
                    DirectCast(TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False), Autodesk.AutoCAD.Interop.IAcadDocument).Application.ZoomExtents()
                End If
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler", "TORTERIO.HMap.HMapDKM.insertDkm", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                RetVal = False
            Finally
                AcadDoc.Database.DisableUndoRecording(False)
                ' Only a reduced copy made by this call is deleted; a file passed in as
                ' already reduced is kept.
                If Not DkmFileIsReduced AndAlso My.Computer.FileSystem.FileExists(ReducedFile) Then My.Computer.FileSystem.DeleteFile(ReducedFile)
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("INSUNITS", Varible_INSUNITS)
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("EXPERT", Varible_EXPERT)
            End Try
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Loads the template drawing's definitions into the model space of AcadDoc through TrAct.
    ''' It returns True only when a block reference could be inserted; the caller must commit
    ''' TrAct.
    ''' </summary>
    Public Shared Function insertTemplate(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal TemplateFileName As String) As Boolean
        Dim RetVal As Boolean = False
        ' Trim is called before the Try, so leading or trailing spaces in the configured path
        ' are ignored.
        Dim FileName As String = TemplateFileName.Trim()

        Dim BTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing

        Try
            If (Not IsNothing(FileName)) AndAlso FileName.Length > 0 AndAlso My.Computer.FileSystem.FileExists(FileName) Then
                BTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                ' Inserts the template file as a block reference at the origin with scale 1
                ' and rotation 0.
                Dim idBlockRef As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, BTR, FileName, New Autodesk.AutoCAD.Geometry.Point3d(0, 0, 0), Nothing, 1, 0, True, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes)
                If idBlockRef.IsValid Then
                    ' The reference is erased at once, so the drawing gets no visible template
                    ' geometry; only what the insertion brought into the database stays.
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, idBlockRef, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite).Erase(True)
                    RetVal = True
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Einlesen der Vorlagendefinitionen ('" & FileName & "')", "TORTERIO.HMap.AppGlobal.insertTemplate", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                End If
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Vorlagendatei existiert nicht ('" & FileName & "')", "TORTERIO.CalsaTro.DkmTools.insertTemplate", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler beim Import der Vorlagendatei ('" & FileName & "')", "TORTERIO.CalsaTro.DkmTools.insertTemplate", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Command entry point. It needs a registered copy, a configured template file that exists
    ''' and at least one chosen DXF file. It then inserts the template and imports the files one
    ''' by one, with progress and Escape cancellation on a status form.
    ''' </summary>
    Public Shared Sub TORTERIO_DkmIN()
        If Not DkmToolsLoad.pIsRegistered Then
            ' Shows a fixed critical message after removing every "x" from the literal, then
            ' stops the command.
            MsgBox("Dxixexsxe Vxexrxsxixoxn ixsxt nxixcxhxt rxexgxixsxtxrxixexrxt".Replace("x", ""), MsgBoxStyle.Critical, "TORTERIO_DkmTools")
            Exit Sub
        End If

        Dim LastMsgID As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes)

        Dim TemplateFile As String

        TemplateFile = DkmToolsLoad.DkmToolsCommands.TemplateFile
        If Not IsNothing(TemplateFile) AndAlso TemplateFile.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(TemplateFile) Then
            ' The file choice starts from the import path saved in the settings.
            Dim DxfFilesArr() As String = DkmToolsLoad.DkmToolsCommands.getDxfFiles(My.Settings.DkmIN_ImportPathPrevious)

            If Not IsNothing(DxfFilesArr) AndAlso DxfFilesArr.GetLength(0) > 0 Then
                Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

                Dim AcadDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim StatusForm As F_DkmImportStatus = Nothing
                Dim Varible_EXPERT As Integer = 0

                Try
                    AcadDocLock = AcadDoc.LockDocument
                    Varible_EXPERT = CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("EXPERT"))
                    ' EXPERT stays raised for the template insertion and the whole import
                    ' loop; the value read here is written back in the Finally.
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("EXPERT", 5)

                    StatusForm = New F_DkmImportStatus()
                    ' The form is told the total file count so that it can show progress as
                    ' each file starts.
                    StatusForm.Initialize(DxfFilesArr.GetLength(0))
                    StatusForm.Show()

                    Trans = AcadDoc.TransactionManager.StartTransaction
                    ' The template goes into its own transaction, which is committed and
                    ' released before any file is imported. The loop therefore runs without a
                    ' transaction opened here, and insertDkm receives Nothing for it.
                    If insertTemplate(AcadDoc, Trans, TemplateFile) Then
                        Trans.Commit()
                        Trans.Dispose() : Trans = Nothing

                        ' evtl. geladenes HMap berücksichtigen
                        Dim AssemblyColl As System.Collections.ObjectModel.ReadOnlyCollection(Of System.Reflection.Assembly) = My.Application.Info.LoadedAssemblies
                        Dim FndHMapDll As Boolean = False
                        For Each ass As System.Reflection.Assembly In AssemblyColl
                            Try
                                ' Assembly.Location can throw for dynamic assemblies, so each
                                ' check has its own empty Catch and such an assembly is just
                                ' skipped.
                                If ass.Location.ToUpper.EndsWith("\HMAP.DLL") Then
                                    FndHMapDll = True
                                    Exit For
                                End If
                            Catch ex As Exception
                            End Try
                        Next

                        ' Vorsorglich beim zyklischen Einfügen mehrerer DXFs deaktivieren,
                        ' da sonst HMap über die Events inst. mit Dllnotfound abstürzt
                        If FndHMapDll Then TORTERIO.TORTERIOAcadConn.TORTERIOAcadLisp.LispEval("(HMapLSP_EventsDisable)", "")

                        For Each FileName As String In DxfFilesArr
                            StatusForm.setNextFile(FileName)
                            ' Each file is reduced, imported by command with zoom extents, and
                            ' its reduced copy deleted; a failure is logged and the loop goes
                            ' on.
                            If Not insertDkm(AcadDoc, Trans, FileName, False, True, True) Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Einfügen der DXF-Datei: '" & FileName & "')", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                            End If
                            ' Lets the status form process pending window messages, including
                            ' the key press that sets ESCPressed.
                            System.Windows.Forms.Application.DoEvents()
                            ' Cancellation is checked only between files; everything imported
                            ' before it stays in the drawing.
                            If StatusForm.ESCPressed Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Abbruch nach Einfügen der DXF-Datei: '" & FileName & "')", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                                Exit For
                            End If
                        Next

                        ' Turns the HMap events back on after the loop, whether it ended
                        ' normally or by cancellation.
                        If FndHMapDll Then TORTERIO.TORTERIOAcadConn.TORTERIOAcadLisp.LispEval("(HMapLSP_EventsEnable)", "")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Einfügen der DKM-Grundlagen (Vorlagendatei: '" & TemplateFile & "')", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                    End If

                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler TORTERIO_DkmIn", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
                Finally
                    ' Restores EXPERT whatever happened in the Try, including a failed
                    ' template insertion.
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("EXPERT", Varible_EXPERT)
                    If Not IsNothing(Trans) Then
                        Trans.Dispose() : AcadDoc = Nothing
                    End If
                    If (Not IsNothing(AcadDocLock)) Then AcadDocLock.Dispose() : AcadDocLock = Nothing
                    ' The status form is closed and disposed last, after the lock has been
                    ' released.
                    If (Not IsNothing(StatusForm)) Then StatusForm.Close() : StatusForm.Dispose() : StatusForm = Nothing
                End Try
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine DXF-Dateien angegeben, Abbruch.", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
            End If
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine Vorlage-DWG für Konvertierung vorhanden/eingestellt, Abbruch.", "TORTERIO.CalsaTro.DkmToolsLoad.DkmToolsCommands.TORTERIO_DkmIN", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, False, Nothing)
        End If

        ' New messages are shown whenever any were added during this command; no flag
        ' suppresses them here.
        If LastMsgID < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes) Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(LastMsgID, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.AllMsgTypes, Nothing, False, False)
        End If

    End Sub

End Class
