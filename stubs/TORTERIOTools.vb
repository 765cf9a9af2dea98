' Small working replacement of the maker's library TORTERIO.TORTERIOTools: a numbered message
' store and a string helper, with only the members that src/ calls.

Namespace TORTERIO.TORTERIOTools

    Public Module TORTERIOMessaging

        Public Enum MsgTypes
            AllMsgTypes
        End Enum

        Private ReadOnly Messages As New List(Of String)

        ''' <summary>Stores a message with its source and exception; its ID is its position, counted from 1.
        ''' ShowNow and Owner are not used by this replacement.</summary>
        Public Sub MessageAdd(ByVal Msg As String, ByVal Source As String, ByVal Ex As Exception, ByVal MsgType As MsgTypes, ByVal ShowNow As Boolean, ByVal Owner As Object)
            Messages.Add(Msg & " [" & Source & "]" & If(IsNothing(Ex), "", ": " & Ex.Message))
        End Sub

        Public Function MessagesLastID(ByVal MsgType As MsgTypes) As Long
            Return Messages.Count
        End Function

        ''' <summary>Writes the messages whose ID is above AfterID to the command line.</summary>
        Public Sub MessagesShow(ByVal AfterID As Long, ByVal MsgType As MsgTypes, ByVal Owner As Object, ByVal AsDialog As Boolean, ByVal ClearAfter As Boolean)
            For i As Integer = CInt(AfterID) To Messages.Count - 1
                Console.WriteLine(Messages(i))
            Next
        End Sub

    End Module

    Public Module TORTERIOString

        ''' <summary>Part Index (from 1) of Text split at Separator; a negative Index counts from the
        ''' end, -1 being the last part. "" when there is no such part.</summary>
        Public Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
            Dim Parts() As String = Split(Text, Separator)
            If Index < 0 Then Index += Parts.Length + 1
            If Index < 1 OrElse Index > Parts.Length Then Return ""
            Return Parts(Index - 1)
        End Function

    End Module

End Namespace
