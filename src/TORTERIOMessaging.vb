Namespace TORTERIOTools

    ''' <summary>
    ''' Messages gathered while a command runs. Each message gets the next ID, so a command notes the
    ''' last ID at its start and shows only what came after it at its end.
    ''' </summary>
    Public Module TORTERIOMessaging

        ''' <summary>
        ''' A message has one type; a filter combines them. All is every type but DebugInfo, and
        ''' AllAndInfo adds DebugInfo to it.
        ''' </summary>
        <Flags>
        Public Enum MsgTypes
            Undefined = 1
            DebugInfo = 2
            Hint = 4
            Attention = 8
            All = Undefined Or Hint Or Attention
            AllAndInfo = All Or DebugInfo
        End Enum

        Private Class Message
            Public ID As Long
            Public Text As String
            Public MsgType As MsgTypes
        End Class

        Private ReadOnly pMessages As New List(Of Message)
        Private pLastID As Long = 0

        ''' <summary>
        ''' Records the message, with the exception's text behind it. With ShowNow it is also shown
        ''' at once.
        ''' </summary>
        Public Sub MessageAdd2(Text As String, Optional Ex As Exception = Nothing, Optional MsgType As MsgTypes = MsgTypes.Undefined, Optional ShowNow As Boolean = False, Optional Owner As System.Windows.Forms.IWin32Window = Nothing)
            If Ex IsNot Nothing Then Text &= " (" & Ex.Message & ")"
            pLastID += 1
            pMessages.Add(New Message With {.ID = pLastID, .Text = Text, .MsgType = MsgType})
            If ShowNow Then MessagesShow(pLastID - 1, MsgType, Owner)
        End Sub

        ''' <summary>The ID of the last message of the given types, 0 when there is none.</summary>
        Public Function MessagesLastID(Optional MsgType As MsgTypes = MsgTypes.AllAndInfo) As Long
            Dim Last As Message = pMessages.LastOrDefault(Function(M) (M.MsgType And MsgType) <> 0)
            Return If(Last Is Nothing, 0, Last.ID)
        End Function

        ''' <summary>
        ''' Shows the messages of the given types recorded after AfterID in one message box titled
        ''' AppName, one a line, with their IDs and types when asked; Remove then forgets them.
        ''' </summary>
        Public Sub MessagesShow(AfterID As Long, MsgType As MsgTypes, Optional Owner As System.Windows.Forms.IWin32Window = Nothing, Optional WithIDs As Boolean = False, Optional WithTypes As Boolean = False, Optional Remove As Boolean = False)
            Dim Shown As List(Of Message) = pMessages.Where(Function(M) M.ID > AfterID AndAlso (M.MsgType And MsgType) <> 0).ToList
            If Shown.Count = 0 Then Return
            Dim Lines = Shown.Select(Function(M) If(WithIDs, M.ID & ": ", "") & If(WithTypes, M.MsgType.ToString & ": ", "") & M.Text)
            System.Windows.Forms.MessageBox.Show(Owner, String.Join(vbCrLf, Lines), AppName)
            If Remove Then pMessages.RemoveAll(Function(M) Shown.Contains(M))
        End Sub

    End Module

End Namespace
