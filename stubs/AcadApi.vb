' Plain stand-in of the CAD host's .NET API: only the Autodesk.AutoCAD.* types and members that
' src/ calls. One document whose database's model space holds objects; DXFIN and the COM Import
' read the DXF's ENTITIES section and add one object per entity.

Namespace Autodesk.AutoCAD.Runtime

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <AttributeUsage(AttributeTargets.Assembly)>
    Public Class ExtensionApplicationAttribute
        Inherits Attribute
        Public ReadOnly Property Type As Type
        Public Sub New(ByVal Type As Type)
            Me.Type = Type
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)>
    Public Class CommandClassAttribute
        Inherits Attribute
        Public ReadOnly Property Type As Type
        Public Sub New(ByVal Type As Type)
            Me.Type = Type
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(ByVal GlobalName As String)
            Me.GlobalName = GlobalName
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
            Me.X = X : Me.Y = Y : Me.Z = Z
        End Sub
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Class DBObject
        Friend ReadOnly Name As String
        Friend IsErased As Boolean
        Friend Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
        Public Sub [Erase](ByVal Erasing As Boolean)
            IsErased = Erasing
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(ByVal Obj As DBObject)
            Me.Obj = Obj
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not IsNothing(Obj)
            End Get
        End Property
    End Structure

    Public Class BlockTableRecord
        Inherits DBObject
        Friend ReadOnly Objects As New List(Of DBObject)
        Friend Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub
        ''' <summary>Objects held that are not erased.</summary>
        Friend ReadOnly Property Count As Integer
            Get
                Return Objects.FindAll(Function(o) Not o.IsErased).Count
            End Get
        End Property
    End Class

    Public Class Database
        Friend ReadOnly ModelSpace As New BlockTableRecord("*Model_Space")
        Friend ReadOnly Blocks As New Dictionary(Of String, BlockTableRecord)(StringComparer.OrdinalIgnoreCase)
        Friend UndoRecordingDisabled As Boolean

        ''' <summary>
        ''' Only records the flag, which the tests read back; AutoCAD actually stops undo recording
        ''' for the database.
        ''' </summary>
        Public Sub DisableUndoRecording(ByVal Disable As Boolean)
            UndoRecordingDisabled = Disable
        End Sub

        ''' <summary>
        ''' Reads the group code/value pairs of a DXF file and gives one object per entity of its
        ''' ENTITIES section, named by the entity type; a file without that section is refused.
        ''' </summary>
        Friend Shared Function ReadDxfEntities(ByVal FileName As String) As List(Of DBObject)
            Dim Lines() As String = IO.File.ReadAllLines(FileName)
            Dim Entities As List(Of DBObject) = Nothing
            For i As Integer = 0 To Lines.Length - 2 Step 2
                Dim Code As String = Lines(i).Trim(), Value As String = Lines(i + 1).Trim()
                If IsNothing(Entities) Then
                    If Code = "2" AndAlso Value = "ENTITIES" Then Entities = New List(Of DBObject)
                ElseIf Code = "0" Then
                    If Value = "ENDSEC" Then Exit For
                    Entities.Add(New DBObject(Value))
                End If
            Next
            If IsNothing(Entities) Then Throw New IO.InvalidDataException("Keine ENTITIES-Sektion in '" & FileName & "'")
            Return Entities
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        ''' <summary>
        ''' Commit does nothing here and Dispose discards nothing, so objects added during a
        ''' transaction stay in model space even without Commit; in AutoCAD, disposing a transaction
        ''' that was not committed aborts its changes.
        ''' </summary>
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        Cancel
        OK
    End Enum

    Public Class PromptStringOptions
        Friend ReadOnly Message As String
        Public Property AllowSpaces As Boolean
        Public Sub New(ByVal Message As String)
            Me.Message = Message
        End Sub
    End Class

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
        Friend Sub New(ByVal Status As PromptStatus, ByVal StringResult As String)
            Me.Status = Status
            Me.StringResult = StringResult
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly Doc As Autodesk.AutoCAD.ApplicationServices.Document
        Friend Sub New(ByVal Doc As Autodesk.AutoCAD.ApplicationServices.Document)
            Me.Doc = Doc
        End Sub

        ''' <summary>Writes the prompt and answers with the next line of standard input; end of input cancels.</summary>
        Public Function GetString(ByVal Options As PromptStringOptions) As PromptResult
            Console.Write(Options.Message)
            Dim Line As String = Console.ReadLine()
            If IsNothing(Line) Then Return New PromptResult(PromptStatus.Cancel, Nothing)
            If Not Options.AllowSpaces AndAlso Line.Contains(" ") Then Line = Line.Substring(0, Line.IndexOf(" "))
            Return New PromptResult(PromptStatus.OK, Line)
        End Function

        ''' <summary>Runs "_.DXFIN" with a file name; any other command is only echoed.</summary>
        Public Sub Command(ByVal ParamArray Parameter() As Object)
            If Parameter.Length = 2 AndAlso CStr(Parameter(0)).ToUpper() = "_.DXFIN" Then
                Doc.Database.ModelSpace.Objects.AddRange(Autodesk.AutoCAD.DatabaseServices.Database.ReadDxfEntities(CStr(Parameter(1))))
            Else
                Console.WriteLine("Befehl: " & Join(Parameter, " "))
            End If
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop

    Public Interface IAcadDocument
        ReadOnly Property Application As AcadApplication
        Function Import(ByVal FileName As String, ByVal InsertionPoint As Object, ByVal ScaleFactor As Double) As Object
    End Interface

    Public Class AcadApplication
        Public Sub ZoomExtents()
            Console.WriteLine("Zoom Grenzen")
        End Sub
    End Class

    ''' <summary>The COM side of a document, as getAcadDocCOM hands it out.</summary>
    Friend Class AcadDocument
        Implements IAcadDocument
        Private ReadOnly Doc As Autodesk.AutoCAD.ApplicationServices.Document
        Friend Sub New(ByVal Doc As Autodesk.AutoCAD.ApplicationServices.Document)
            Me.Doc = Doc
        End Sub
        Public ReadOnly Property Application As New AcadApplication Implements IAcadDocument.Application
        ''' <summary>
        ''' InsertionPoint and ScaleFactor are ignored here and the entities are added as read;
        ''' AutoCAD's Import places the drawing at the insertion point with the given scale factor.
        ''' </summary>
        Public Function Import(ByVal FileName As String, ByVal InsertionPoint As Object, ByVal ScaleFactor As Double) As Object Implements IAcadDocument.Import
            Doc.Database.ModelSpace.Objects.AddRange(Autodesk.AutoCAD.DatabaseServices.Database.ReadDxfEntities(FileName))
            Return Nothing
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Database As New Autodesk.AutoCAD.DatabaseServices.Database
        Public ReadOnly Property TransactionManager As New Autodesk.AutoCAD.DatabaseServices.TransactionManager
        Public ReadOnly Property Editor As Autodesk.AutoCAD.EditorInput.Editor
        Friend ReadOnly AcadDocument As Autodesk.AutoCAD.Interop.IAcadDocument

        Friend Sub New()
            Editor = New Autodesk.AutoCAD.EditorInput.Editor(Me)
            AcadDocument = New Autodesk.AutoCAD.Interop.AcadDocument(Me)
        End Sub

        Public ReadOnly Property IsActive As Boolean
            Get
                Return Me Is Core.Application.MdiActiveDocument
            End Get
        End Property

        ''' <summary>
        ''' Locking does nothing in this stub; in AutoCAD the returned lock holds the document until
        ''' it is disposed.
        ''' </summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public Class Application
        Friend Shared MdiActiveDocument As Document
        ''' <summary>
        ''' Only EXPERT and INSUNITS exist in this stub, both starting at 0, so reading or setting
        ''' any other variable throws; AutoCAD has many more system variables.
        ''' </summary>
        Private Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"EXPERT", 0}, {"INSUNITS", 0}}

        ''' <summary>Unknown names throw, as in the host.</summary>
        Public Shared Function GetSystemVariable(ByVal Name As String) As Object
            Return SystemVariables(Name)
        End Function

        Public Shared Sub SetSystemVariable(ByVal Name As String, ByVal Value As Object)
            If Not SystemVariables.ContainsKey(Name) Then Throw New ArgumentException("Unbekannte Systemvariable " & Name)
            SystemVariables(Name) = Value
        End Sub
    End Class

End Namespace
