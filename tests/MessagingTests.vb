''' <summary>Messages gathered while a command runs and shown at its end.</summary>
Public Class MessagingTests

    ''' <summary>
    ''' Only the messages after the start ID, of the asked types, are shown, in one box titled with
    ''' the application's name; shown messages can be forgotten, the others stay.
    ''' </summary>
    <Fact>
    Public Sub Messages_ShownAfterTheStartID()
        Dim Start As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.AllAndInfo)
        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Exception", New InvalidOperationException("disk full"), TORTERIOTools.TORTERIOMessaging.MsgTypes.Attention)
        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Evaluate fieldname from formula failed", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.DebugInfo)
        Dim DebugID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.DebugInfo)
        Assert.Equal(Start + 1, TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All))
        Assert.Equal(Start + 2, DebugID)

        Dim Shown As New List(Of String)
        Using Closer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler Closer.Tick, Sub()
                                        For Each Box As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
                                            Shown.Add(Box.Text)
                                            Box.Close()
                                        Next
                                    End Sub
            Closer.Start()
            TORTERIOTools.TORTERIOMessaging.MessagesShow(Start, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, True, True, True)
        End Using
        Assert.Equal({"SolvaRia"}, Shown)
        Assert.True(TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) <= Start)
        Assert.Equal(DebugID, TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.AllAndInfo))
    End Sub

End Class
