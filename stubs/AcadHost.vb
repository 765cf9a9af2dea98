' Stand-in of the CAD host program: loads the plug-in DLL named as argument, calls Initialize of
' the class that its ExtensionApplication attribute names, then runs each command name typed on
' standard input and writes how many objects model space holds after it.
Imports System.Reflection
Imports Autodesk.AutoCAD.Runtime

Public Module AcadHost

    ''' <summary>
    ''' Runs the plug-in in a domain of its own, which, as in the host, has no managed entry assembly.
    ''' </summary>
    <STAThread()>
    Public Sub Main(ByVal args() As String)
        Dim Domain As AppDomain = AppDomain.CreateDomain("Zeichnung1")
        Domain.SetData("PlugIn", args(0))
        Domain.DoCallBack(AddressOf Run)
    End Sub

    Private Sub Run()
        Autodesk.AutoCAD.ApplicationServices.Core.Application.MdiActiveDocument = New Autodesk.AutoCAD.ApplicationServices.Document()
        Dim PlugIn As Assembly = Assembly.LoadFrom(CStr(AppDomain.CurrentDomain.GetData("PlugIn")))
        For Each Attr As ExtensionApplicationAttribute In PlugIn.GetCustomAttributes(GetType(ExtensionApplicationAttribute), False)
            DirectCast(Activator.CreateInstance(Attr.Type), IExtensionApplication).Initialize()
        Next
        Dim Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each Attr As CommandClassAttribute In PlugIn.GetCustomAttributes(GetType(CommandClassAttribute), False)
            For Each Method As MethodInfo In Attr.Type.GetMethods()
                For Each Cmd As CommandMethodAttribute In Method.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                    Commands(Cmd.GlobalName) = Method
                Next
            Next
        Next
        Dim Line As String = Console.ReadLine()
        Do Until IsNothing(Line)
            Dim Method As MethodInfo = Nothing
            If Commands.TryGetValue(Line.Trim(), Method) Then
                Method.Invoke(If(Method.IsStatic, Nothing, Activator.CreateInstance(Method.DeclaringType)), Nothing)
            ElseIf Line.Trim().Length > 0 Then
                Console.WriteLine("Unbekannter Befehl: " & Line)
            End If
            Console.WriteLine("Modellbereich: " & Autodesk.AutoCAD.ApplicationServices.Core.Application.MdiActiveDocument.Database.ModelSpace.Count & " Objekte")
            Line = Console.ReadLine()
        Loop
    End Sub

End Module
