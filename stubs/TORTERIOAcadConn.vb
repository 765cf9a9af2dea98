' Small working replacement of the maker's library TORTERIO.TORTERIOAcadConn: command-line output,
' the current document, model space access, block reference insert and the LISP call, passed to
' the stand-in host, with only the members that src/ calls.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools

Namespace TORTERIO.TORTERIOAcadConn

    Public Module TORTERIOAcConn

        Public ReadOnly Property AcadDocument_Current As Document
            Get
                Return Core.Application.MdiActiveDocument
            End Get
        End Property

        ''' <summary>Writes Message as a line of the command line; the flags are not used by this replacement.</summary>
        Public Sub AcSendMessage(ByVal Message As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Flag3 As Boolean)
            Console.WriteLine(Message.TrimStart(ControlChars.Cr, ControlChars.Lf))
        End Sub

        Public Sub AcSendCommandPrompt()
            Console.WriteLine("Befehl:")
        End Sub

    End Module

    Public Module AcadVersionSpecific

        Public Function getAcadDocCOM(ByVal AcadDoc As Document, ByVal Flag As Boolean) As Object
            Return AcadDoc.AcadDocument
        End Function

    End Module

    Public Module TORTERIOAcTools

        Public Function getModelSpace(ByVal TrAct As Transaction, ByVal Db As Database, ByVal Mode As OpenMode) As BlockTableRecord
            Return Db.ModelSpace
        End Function

        Public Function getObjectByObjectID(ByVal TrAct As Transaction, ByVal Id As ObjectId, ByVal Mode As OpenMode) As DBObject
            Return Id.Obj
        End Function

        ''' <summary>
        ''' Defines a block named after the drawing file from its entities and adds a reference to
        ''' it to BTR; an invalid ObjectId and a message when the file can't be read as a drawing.
        ''' </summary>
        Public Function BlockRefInsert(ByVal TrAct As Transaction, ByVal AcadDoc As Document, ByVal BTR As BlockTableRecord, ByVal FileName As String, ByVal InsertPoint As Autodesk.AutoCAD.Geometry.Point3d, ByVal Attributes As Object, ByVal Scale As Double, ByVal Rotation As Double, ByVal FromFile As Boolean, ByVal MsgType As MsgTypes) As ObjectId
            Try
                Dim BlockName As String = IO.Path.GetFileNameWithoutExtension(FileName)
                Dim Block As New BlockTableRecord(BlockName)
                Block.Objects.AddRange(Database.ReadDxfEntities(FileName))
                AcadDoc.Database.Blocks(BlockName) = Block
                Dim BlockRef As New DBObject("INSERT " & BlockName)
                BTR.Objects.Add(BlockRef)
                Return New ObjectId(BlockRef)
            Catch ex As Exception
                MessageAdd("Block nicht eingefügt ('" & FileName & "')", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", ex, MsgType, False, Nothing)
                Return Nothing
            End Try
        End Function

    End Module

    Public Module TORTERIOAcadLisp

        ''' <summary>Passes the LISP expression to the host's command line; the second argument is not used by this replacement.</summary>
        Public Sub LispEval(ByVal Expression As String, ByVal Param2 As String)
            AcadDocument_Current.Editor.Command(Expression)
        End Sub

    End Module

End Namespace
