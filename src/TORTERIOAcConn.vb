Namespace TORTERIOAcadConn

    ''' <summary>The connection to the running CAD program: its application, document and command line.</summary>
    Public Module TORTERIOAcConn

        ''' <summary>
        ''' Writes the message on the active document's command line, on a new line when asked. Alert
        ''' also shows it in a message box; DoEvents lets the program take its pending window events.
        ''' </summary>
        Public Sub AcSendMessage(Message As String, NewLine As Boolean, Alert As Boolean, DoEvents As Boolean)
            AcadDocEditor_Current.WriteMessage(If(NewLine, vbLf, "") & Message)
            If Alert Then System.Windows.Forms.MessageBox.Show(Message, AppName)
            If DoEvents Then System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>The application's automation object, called late-bound (ZoomExtents).</summary>
        Public ReadOnly Property AcadAppCOM As Object
            Get
                Return Bricscad.ApplicationServices.Application.AcadApplication
            End Get
        End Property

        Public ReadOnly Property AcadDocEditor_Current As Bricscad.EditorInput.Editor
            Get
                Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
            End Get
        End Property

    End Module

End Namespace
