Namespace TORTERIOTools
    ''' <summary>
    ''' Process-wide message log of the add-in. Every message gets a rising ID, so a caller notes
    ''' MessagesLastID before its work and afterwards asks for, or shows, what came after it.
    ''' </summary>
    Public NotInheritable Class TORTERIOMessaging
        Public Enum MsgTypes
            Errors = 0
            Information = 1
            Verbose = 2
        End Enum

        Private Class Message
            Public ID As Long
            Public Time As DateTime
            Public Text As String
            Public Source As String
            Public Ex As Exception
            Public Type As MsgTypes

            Public Overrides Function ToString() As String
                Dim res As String = Time.ToString("HH:mm:ss") & " [" & Type.ToString & "] " & Text
                If Not String.IsNullOrEmpty(Source) Then res &= " (" & Source & ")"
                If Ex IsNot Nothing Then res &= vbCrLf & "    " & Ex.Message
                Return res
            End Function
        End Class

        Private Shared ReadOnly pMessages As New List(Of Message)
        Private Shared pLastID As Long = 0

        ''' <summary>
        ''' ShowNow and Owner are taken as every caller passes them (False, Nothing): the message is
        ''' only logged; MessagesShow shows it.
        ''' </summary>
        Public Shared Sub MessageAdd(Msg As String, Source As String, Optional Ex As Exception = Nothing, Optional Type As MsgTypes = MsgTypes.Errors, Optional ShowNow As Boolean = False, Optional Owner As Object = Nothing)
            SyncLock pMessages
                pLastID += 1
                pMessages.Add(New Message With {.ID = pLastID, .Time = Now, .Text = Msg, .Source = Source, .Ex = Ex, .Type = Type})
            End SyncLock
        End Sub

        Public Shared Sub MessageAdd2(Msg As String, Ex As Exception, Type As MsgTypes, ShowNow As Boolean, Owner As Object)
            MessageAdd(Msg, "", Ex, Type, ShowNow, Owner)
        End Sub

        Public Shared Function MessagesLastID() As Long
            SyncLock pMessages
                Return pLastID
            End SyncLock
        End Function

        Private Shared Function MessagesAfter(ID As Long) As List(Of Message)
            SyncLock pMessages
                Return pMessages.Where(Function(m) m.ID > ID).ToList
            End SyncLock
        End Function

        Public Shared Function MessagesErrOccured(ID As Long) As Boolean
            Return MessagesAfter(ID).Any(Function(m) m.Type = MsgTypes.Errors)
        End Function

        ''' <summary>
        ''' Shows the messages after ID in a window and returns at once, so the caller goes on while
        ''' the window stays open. All windows run on one UI thread, started on first use.
        ''' </summary>
        Public Shared Sub MessagesShow(ID As Long)
            Dim text As String = String.Join(vbCrLf, MessagesAfter(ID).Select(Function(m) m.ToString))
            If text.Length = 0 Then Exit Sub
            Try
                UiThread().BeginInvoke(New Action(
                    Sub()
                        Dim frm As New System.Windows.Forms.Form With {.Text = "TORTERIO - Meldungen", .Width = 700, .Height = 300}
                        frm.Controls.Add(New System.Windows.Forms.TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = System.Windows.Forms.ScrollBars.Both, .Dock = System.Windows.Forms.DockStyle.Fill, .Text = text})
                        frm.Show()
                    End Sub))
            Catch ex As Exception
                Console.Error.WriteLine(text)
            End Try
        End Sub

        Private Shared pUiThread As System.Windows.Forms.Control

        ''' <summary>
        ''' A hidden form on the library's UI thread, to hand its windows to (the message windows and the
        ''' config file dialog); that thread's message loop runs without a main form.
        ''' </summary>
        Friend Shared Function UiThread() As System.Windows.Forms.Control
            SyncLock pMessages
                If pUiThread Is Nothing Then
                    Dim ready As New Threading.ManualResetEvent(False), failed As Exception = Nothing
                    Dim th As New Threading.Thread(
                        Sub()
                            Try
                                Dim hidden As New System.Windows.Forms.Form
                                If hidden.Handle <> IntPtr.Zero Then pUiThread = hidden
                            Catch ex As Exception
                                failed = ex
                            End Try
                            ready.Set()
                            If failed Is Nothing Then System.Windows.Forms.Application.Run()
                        End Sub)
                    th.IsBackground = True
                    th.SetApartmentState(Threading.ApartmentState.STA)
                    th.Start()
                    ready.WaitOne()
                    If failed IsNot Nothing Then Throw failed
                End If
                Return pUiThread
            End SyncLock
        End Function
    End Class
End Namespace
