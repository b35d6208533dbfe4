Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Works the program's modal screens as a user does. Each answer waits for a screen of its type to
''' show and then touches it (nested screens that the touch opens are answered by the next answers,
''' in order). A screen that no answer fits for 30 s is closed, so a wrong path fails the test
''' instead of hanging it.
''' </summary>
Friend Class Screens

    Private ReadOnly steps As New List(Of KeyValuePair(Of Type, Action(Of Form)))

    Public Function Answer(Of T As Form)(ByVal act As Action(Of T)) As Screens
        steps.Add(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) act(CType(f, T))))
        Return Me
    End Function

    ''' <summary>
    ''' A popup closed with its option n (0 is the first).
    ''' </summary>
    Public Function Popup(ByVal n As Integer) As Screens
        Return Answer(Of ADP600.frm_UIPopupMessage)(Sub(f) Tap(f, "picOption" & n))
    End Function

    Public Function Pin(ByVal pintext As String) As Screens
        Return Answer(Of ADP600.frm_UIPasswordEntry)(Sub(f)
                                                        For Each c As Char In pintext
                                                            f.presskey(c.ToString)
                                                        Next
                                                        f.presskey("ok")
                                                    End Sub)
    End Function

    ''' <summary>
    ''' The text entry cleared, text typed on the keyboard, then OK.
    ''' </summary>
    Public Function Text(ByVal typed As String) As Screens
        Return Answer(Of ADP600.frm_UIAlphaEntry)(Sub(f)
                                                     Dim press As MethodInfo = GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance)
                                                     For n As Integer = 1 To 30
                                                         f.presskey("back")
                                                     Next
                                                     For Each c As Char In typed
                                                         press.Invoke(f, New Object() {New KeyPressEventArgs(c)})
                                                     Next
                                                     f.presskey("ok")
                                                 End Sub)
    End Function

    ''' <summary>
    ''' The answers of more, after these.
    ''' </summary>
    Public Function [Then](ByVal more As Screens) As Screens
        steps.AddRange(more.steps)
        Return Me
    End Function

    ''' <summary>
    ''' A number typed on the keypad (nothing: the number shown kept), then OK.
    ''' </summary>
    Public Function Number(ByVal typed As String) As Screens
        Return Answer(Of ADP600.frm_UINumberEntry)(Sub(f)
                                                      For Each c As Char In typed
                                                          f.presskey(c.ToString)
                                                      Next
                                                      f.presskey("ok")
                                                  End Sub)
    End Function

    Public Function Item(ByVal n As Integer) As Screens
        Return Answer(Of ADP600.frm_UIListDialog)(Sub(f) Tap(f, "picItem" & n))
    End Function

    Public Sub Run(ByVal show As Action)
        Dim done As Integer = 0
        Dim waited As Integer = 0
        Dim used As New List(Of Form)
        Dim answered As New List(Of Form)
        Dim unanswered As String = ""
        Dim failure As Exception = Nothing
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 Dim f As Form = Nothing
                                 If done < steps.Count Then
                                     f = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Visible AndAlso x.GetType() Is steps(done).Key AndAlso Not used.Contains(x))
                                 End If
                                 If f Is Nothing Then
                                     If Not waiting Then waited += 1
                                     If waited > 600 Then
                                         waited = 0
                                         For Each x As Form In Application.OpenForms.Cast(Of Form)().Where(Function(y) y.Visible).ToList()
                                             unanswered &= " " & x.GetType().Name & If(TypeOf x Is ADP600.frm_UIPopupMessage, " (" & ADP600.globals.msgpopup.message & ")", "")
                                             x.DialogResult = DialogResult.Abort
                                         Next
                                     End If
                                     Exit Sub
                                 End If
                                 waited = 0
                                 used.Add(f)
                                 answered.Add(f)
                                 ' Answered until it closes: the same screen may show again at once.
                                 Dim closed As EventHandler = Nothing
                                 closed = Sub(sender, e)
                                              If f.Visible Then Exit Sub
                                              used.Remove(f)
                                              RemoveHandler f.VisibleChanged, closed
                                          End Sub
                                 AddHandler f.VisibleChanged, closed
                                 Dim act As Action(Of Form) = steps(done).Value
                                 done += 1
                                 ' Run after this tick, so a touch that opens a screen does not nest in the tick.
                                 f.BeginInvoke(New MethodInvoker(Sub()
                                                                     Try
                                                                         act(f)
                                                                     Catch ex As Exception
                                                                         If failure Is Nothing Then failure = ex
                                                                         f.DialogResult = DialogResult.Abort
                                                                     End Try
                                                                 End Sub))
                             End Sub
        tmr.Start()
        Try
            show()
        Finally
            tmr.Stop()
            tmr.Dispose()
            ' Under Mono a closed screen keeps its DialogResult when it shows again: it is cleared,
            ' so the program's screens are left as a first showing finds them.
            For Each f As Form In answered
                If Not f.IsDisposed AndAlso Not f.Visible Then f.DialogResult = DialogResult.None
            Next
        End Try
        If failure IsNot Nothing Then Throw New Exception("answer " & done.ToString, failure)
        Assert.True(steps.Count = done, "answered " & done & " of " & steps.Count & " screens; closed unanswered:" & unanswered)
    End Sub

    ''' <summary>
    ''' A touch on a control: its MouseDown and MouseUp at (x, y).
    ''' </summary>
    Public Shared Sub Tap(ByVal form As Form, ByVal name As String, Optional ByVal x As Integer = 10, Optional ByVal y As Integer = 10)
        Dim c As Control = form.Controls.Find(name, True)(0)
        Dim args As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {args})
        GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {args})
    End Sub

    ''' <summary>
    ''' The program's own instance of a screen, the one its code names by the screen's name.
    ''' </summary>
    Public Shared Function Shown(Of T As Form)() As T
        Dim forms As Object = GetType(ADP600.globals).Assembly.GetType("ADP600.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return CType(forms.GetType().GetProperty(GetType(T).Name).GetValue(forms), T)
    End Function

    ''' <summary>
    ''' Lets the screens run until done, for at most the seconds given (no screen is closed for
    ''' want of an answer meanwhile).
    ''' </summary>
    Public Shared Sub WaitFor(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 60)
        Dim clock As Stopwatch = Stopwatch.StartNew
        waiting = True
        Try
            Do Until done()
                Assert.True(clock.Elapsed.TotalSeconds < seconds, "timed out")
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
        Finally
            waiting = False
        End Try
    End Sub

    Private Shared waiting As Boolean

End Class
