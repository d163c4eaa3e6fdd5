Imports TORTERIO.TORTERIOTools
Imports Xunit

''' <summary>The message list the commands rest on: IDs, types, what counts as an error and what is shown.</summary>
Public Class MessagingTests

    ''' <summary>
    ''' Adds messages of several types to the plug-in's shared message list and checks how IDs are
    ''' handed out, which entries count as errors, and which entries end up shown as a message box.
    ''' </summary>
    <Fact>
    Public Sub LastIdPerType_AndErrorsSince()
        Dim start As Long = TORTERIOMessaging.MessagesLastID()
        Dim boxId As Long = TORTERIOMessaging.MessageAdd("box", "test", Nothing, TORTERIOMessaging.MsgTypes.MsgBox)
        Dim infoId As Long = TORTERIOMessaging.MessageAdd("info", "test", "detail", TORTERIOMessaging.MsgTypes.Info)
        ' IDs are handed out consecutively across message types.
        Assert.Equal(boxId + 1, infoId)
        Assert.Equal(boxId, TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.MsgBox))
        Assert.Equal(infoId, TORTERIOMessaging.MessagesLastID())
        Assert.False(TORTERIOMessaging.MessagesErrOccured(boxId))
        ' The two calls differ only in their lower ID: from boxId no error is reported, from the
        ' earlier start ID one is.
        Assert.True(TORTERIOMessaging.MessagesErrOccured(start))
    End Sub

    <Fact>
    Public Sub Show_LeavesSuppressedAndOtherTypesOut()
        Dim start As Long = TORTERIOMessaging.MessagesLastID()
        TORTERIOMessaging.MessageAdd("far away", "test", Nothing, TORTERIOMessaging.MsgTypes.MsgBoxSuppressed)
        TORTERIOMessaging.MessageAdd("break", "test", New Exception("eUserBreak"), TORTERIOMessaging.MsgTypes.TORTERIOMessagingThrowWithoutAnyShow Or TORTERIOMessaging.MsgTypes.Abort)
        TORTERIOMessaging.MessageAdd("error", "test", Nothing, TORTERIOMessaging.MsgTypes.Err)
        Dim shown As Boolean
        ' None of the three added messages has the plain MsgBox type, so the filtered call shows
        ' nothing.
        Run(Sub() shown = TORTERIOMessaging.MessagesShow(start, TORTERIOMessaging.MsgTypes.MsgBox))
        Assert.False(shown)
        Run(Sub() shown = TORTERIOMessaging.MessagesShow(start))
        Assert.True(shown)
        ' Three messages were added, yet only one box is closed.
        Assert.Equal(1, BoxesClosed)
    End Sub

End Class
