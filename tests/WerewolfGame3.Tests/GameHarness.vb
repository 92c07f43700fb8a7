<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 as the program does: its default instance, shown on a UI thread of its own, with
''' the Instructions box closed once it has stood 300 ms. Form1's members are reached through
''' reflection.
''' </summary>
Friend Class GameHarness
    ''' <summary>
    ''' Instance members of any visibility, so Form1's private fields and handlers can be reached by
    ''' name; shared members are not matched.
    ''' </summary>
    Private Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Public ReadOnly Form As Form1
    Public InstructionsSeen As Boolean
    Public InstructionsClosedAt As DateTime

    ''' <summary>
    ''' Runs the body on a fresh STA thread, as Windows Forms needs, and blocks until it ends. The
    ''' form is closed and disposed, and any failure is rethrown on the caller's thread with its
    ''' original stack trace.
    ''' </summary>
    Public Shared Sub Run(body As Action(Of GameHarness), Optional live As Boolean = False)
        Dim failure As Exception = Nothing
        Dim ui As New Threading.Thread(
            Sub()
                Try
                    Dim h As New GameHarness()
                    ' Unless live, the game timer is stopped first, so no tick changes state
                    ' between steps and each test calls the updates itself.
                    If Not live Then h.Field(Of Timer)("gameTimer").Stop()
                    Try
                        body(h)
                    Finally
                        h.Form.Close()
                        h.Form.Dispose()
                    End Try
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Sub New()
        ' This is the default instance from VB's My.Forms, the same Form1 object the program uses.
        ' That property is Friend in the game assembly, so it is read through reflection.
        Dim forms = GetType(Form1).Assembly.GetType("WerewolfGame3.My.MyProject").GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Form = CType(forms.GetType().GetProperty("Form1").GetValue(forms), Form1)
        Dim opened = DateTime.Now
        ' A Windows Forms timer ticks only while this thread pumps messages, such as inside a
        ' modal dialog's loop or in Pump.
        Dim closer As New Timer With {.Interval = 50}
        AddHandler closer.Tick, Sub()
                                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = "Instructions").ToList()
                                        ' Return leaves the handler, so a box found at, say, 250
                                        ' ms stays open until a tick after 300 ms. The ToList copy
                                        ' lets a box close while the loop runs.
                                        If DateTime.Now < opened.AddMilliseconds(300) Then Return
                                        InstructionsSeen = True
                                        InstructionsClosedAt = DateTime.Now
                                        box.Close()
                                        closer.Stop()
                                    Next
                                End Sub
        closer.Start()
        Form.Show()
    End Sub

    Public Function Field(Of T)(name As String) As T
        ' GetField returns Nothing for an unknown name, so a misspelt field surfaces here as a
        ' NullReferenceException.
        Return CType(GetType(Form1).GetField(name, Flags).GetValue(Form), T)
    End Function

    Public Sub SetField(name As String, value As Object)
        GetType(Form1).GetField(name, Flags).SetValue(Form, value)
    End Sub

    Public Function Invoke(name As String, ParamArray args() As Object) As Object
        Return GetType(Form1).GetMethod(name, Flags).Invoke(Form, args)
    End Function

    Public Function Count(name As String) As Integer
        Return Field(Of Collections.IList)(name).Count
    End Function

    Public Sub Place(name As String, item As Object)
        Field(Of Collections.IList)(name).Add(item)
    End Sub

    ''' <summary>Empties the named lists, so that only what a test places stands on the field.</summary>
    Public Sub Clear(ParamArray names() As String)
        For Each name In names
            Field(Of Collections.IList)(name).Clear()
        Next
    End Sub

    ''' <summary>
    ''' RectangleF is a structure, so reading gives a copy; changes reach the form only through the
    ''' setter.
    ''' </summary>
    Public Property Player As RectangleF
        Get
            Return Field(Of RectangleF)("player")
        End Get
        Set(value As RectangleF)
            SetField("player", value)
        End Set
    End Property

    Public Sub Press(key As Keys)
        ' Calls the KeyDown handler directly; no KeyUp follows, so a pressed key is never released
        ' here.
        Invoke("Form1_KeyDown", Form, New KeyEventArgs(key))
    End Sub

    Public Sub Pump(milliseconds As Integer)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        While DateTime.Now < until
            ' DoEvents runs pending messages, timer ticks included; the short sleep keeps the wait
            ' from spinning.
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    Public Function Paint() As Bitmap
        ' Paints into an off-screen bitmap of the client size by calling the Paint handler, so
        ' tests can read pixels.
        Dim canvas As New Bitmap(Form.ClientSize.Width, Form.ClientSize.Height)
        Using g = Graphics.FromImage(canvas)
            Invoke("Form1_Paint", Form, New PaintEventArgs(g, Form.ClientRectangle))
        End Using
        Return canvas
    End Function
End Class
