'########################################################################################################################
Namespace TORTERIOTools

    ''' <summary>
    ''' The process-wide message list. Every message gets the next ID, so a caller notes the last ID
    ''' before its work and shows only what was added after it.
    ''' </summary>
    Public Class TORTERIOMessaging

#Region "Types"

        ''' <summary>
        ''' Combined with Or; the error names are one flag under several names.
        ''' </summary>
        <Flags()>
        Public Enum MsgTypes As Integer
            Undefined = 0
            Info = 1
            MsgBox = 2
            MsgBoxSuppressed = 4
            Err = 8
            MsgErr = Err
            MsgError = Err
            [Error] = Err
            Error_Normal = Err
            CriticalError = 16
            Abort = 32
            TORTERIOMessagingThrowWithoutAnyShow = 64
        End Enum

        Public Class Message
            Public Property ID As Long
            Public Property Text As String
            Public Property Source As String
            Public Property Detail As String
            Public Property MsgType As MsgTypes
        End Class

#End Region

#Region "Properties"

        Private Shared pMessages As New List(Of Message)
        Private Shared pLastID As Long = 0

        ''' <summary>
        ''' These types are kept in the list but never shown.
        ''' </summary>
        Private Const pSuppressedTypes As MsgTypes = MsgTypes.MsgBoxSuppressed Or MsgTypes.TORTERIOMessagingThrowWithoutAnyShow

        Public Shared ReadOnly Property Messages As List(Of Message)
            Get
                Return pMessages
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' ExOrDetail is an Exception, a String or Nothing. With ShowNow the message is shown at once.
        ''' </summary>
        Public Shared Function MessageAdd(ByVal Msg As String, ByVal Source As String,
                                          Optional ByVal ExOrDetail As Object = Nothing,
                                          Optional ByVal MsgType As MsgTypes = MsgTypes.Err,
                                          Optional ByVal ShowNow As Boolean = False,
                                          Optional ByVal Owner As System.Windows.Forms.IWin32Window = Nothing) As Long
            Dim detail As String = ""
            If TypeOf ExOrDetail Is Exception Then
                detail = DirectCast(ExOrDetail, Exception).Message
            ElseIf ExOrDetail IsNot Nothing Then
                detail = ExOrDetail.ToString
            End If
            pLastID += 1
            pMessages.Add(New Message With {.ID = pLastID, .Text = Msg, .Source = Source, .Detail = detail, .MsgType = MsgType})
            If ShowNow Then MessagesShow(pLastID - 1, MsgType, Owner)
            Return pLastID
        End Function

        ''' <summary>
        ''' The ID of the newest message that carries every flag of MsgType; Undefined takes any
        ''' message. 0 when there is none.
        ''' </summary>
        Public Shared Function MessagesLastID(Optional ByVal MsgType As MsgTypes = MsgTypes.Undefined) As Long
            For i As Integer = pMessages.Count - 1 To 0 Step -1
                If (pMessages(i).MsgType And MsgType) = MsgType Then Return pMessages(i).ID
            Next
            Return 0
        End Function

        ''' <summary>
        ''' True when a message newer than SinceID is anything but Info.
        ''' </summary>
        Public Shared Function MessagesErrOccured(ByVal SinceID As Long) As Boolean
            Return pMessages.Exists(Function(m) m.ID > SinceID AndAlso m.MsgType <> MsgTypes.Info)
        End Function

        ''' <summary>
        ''' Shows the messages newer than SinceID that carry MsgType in one message box; suppressed
        ''' types are left out. ShowDetails adds source and exception text, RemoveShown drops the shown
        ''' messages from the list.
        ''' </summary>
        Public Shared Function MessagesShow(ByVal SinceID As Long,
                                            Optional ByVal MsgType As MsgTypes = MsgTypes.Undefined,
                                            Optional ByVal Owner As System.Windows.Forms.IWin32Window = Nothing,
                                            Optional ByVal ShowDetails As Boolean = False,
                                            Optional ByVal RemoveShown As Boolean = False) As Boolean
            Dim shown As List(Of Message) = pMessages.FindAll(Function(m) m.ID > SinceID AndAlso (m.MsgType And MsgType) = MsgType AndAlso (m.MsgType And pSuppressedTypes) = 0)
            If shown.Count = 0 Then Return False

            Dim txt As New System.Text.StringBuilder
            For Each m As Message In shown
                If txt.Length > 0 Then txt.AppendLine()
                txt.AppendLine(m.Text)
                If ShowDetails Then
                    txt.AppendLine("(" & m.Source & ")")
                    If m.Detail.Length > 0 Then txt.AppendLine(m.Detail)
                End If
            Next
            Dim icon As MessageBoxIcon = If(shown.Exists(Function(m) m.MsgType <> MsgTypes.Info), MessageBoxIcon.Error, MessageBoxIcon.Information)
            MessageBox.Show(Owner, txt.ToString.TrimEnd, TORTERIOTranslate.getStringTranslated("DraroVex - Messages"), MessageBoxButtons.OK, icon)
            If RemoveShown Then pMessages.RemoveAll(Function(m) shown.Contains(m))
            Return True
        End Function

#End Region

    End Class

End Namespace
'########################################################################################################################
