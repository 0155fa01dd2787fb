<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test starts from, as the program starts: Erp.config, the connection, the licence
''' check (a fresh database is in the trial), the login of the first-start user.
''' Derive a test class from ErpTest: it answers the message boxes and dialogs the code shows.
''' </summary>
Public Module Env
    Private _cnn As SqlConnection
    Private _mc As Meclass.MeClass
    Private _login As Meclass.Share.Login

    Private Sub Init()
        If _cnn IsNot Nothing Then Exit Sub
        Dim cnn As SqlConnection = Erp.Start.Connect()
        If Not New RegSoft.RegManager(cnn, Erp.Start.Setting("ConnectionString"), Erp.Start.Setting("SoftCode"), Erp.Start.Setting("Company"), Erp.Start.Setting("Key")).isTry() Then
            Throw New InvalidOperationException("The licence check refuses to start: tests begin in the trial.")
        End If
        _mc = New Meclass.MeClass(cnn)
        _login = Meclass.Share.Login.CheckLogin("admin", "admin", _mc, cnn)
        _cnn = cnn
    End Sub

    ''' <summary>The open connection the start made.</summary>
    Public Function Cnn() As SqlConnection
        Init()
        Return _cnn
    End Function

    Public Function Mc() As Meclass.MeClass
        Init()
        Return _mc
    End Function

    ''' <summary>The first-start user, who holds every right.</summary>
    Public Function Admin() As Meclass.Share.Login
        Init()
        Return _login
    End Function

    ''' <summary>Runs SQL with @p0, @p1 … parameters on a connection of its own.</summary>
    Public Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As DataTable
        Init()
        Dim dt As New DataTable
        Using cn As New SqlConnection(_mc.SqlCnnTxt)
            cn.Open()
            Dim cmd As New SqlCommand(text, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            If text.TrimStart.StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                Dim adp As New SqlDataAdapter(cmd)
                adp.Fill(dt)
            Else
                cmd.ExecuteNonQuery()
            End If
        End Using
        Return dt
    End Function

    ''' <summary>The rows of a select, each as its values joined by "|".</summary>
    Public Function Joined(ByVal text As String, ByVal ParamArray values() As Object) As String()
        Return Sql(text, values).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray
    End Function

    ''' <summary>A new user of department bm (made if missing) holding only the given rights.</summary>
    Public Function User(ByVal bm As String, ByVal ParamArray rights() As String) As Meclass.Share.Login
        If Sql("select BmNo from b_bm where BmNo=@p0", bm).Rows.Count = 0 Then Sql("insert into b_bm (BmNo,BmName) values (@p0,@p0)", bm)
        Dim no As String = Unique("u")
        Sql("insert into b_users (UserNo,UserName,Password,BmNo) values (@p0,@p0,'x',@p1)", no, bm)
        For Each r As String In rights
            Sql("insert into b_UserImpower (UserNo,ImpowerName) values (@p0,@p1)", no, r)
        Next
        Return New Meclass.Share.Login(no, Mc, Cnn)
    End Function

    ''' <summary>
    ''' A new number for a row the test makes: ten digits led by "00", so it sorts below every
    ''' bill number a form gives department 01 and leaves the forms' numbering as it is. The prefix
    ''' only names what the number is for.
    ''' </summary>
    Public Function Unique(ByVal prefix As String) As String
        Return "00" & ((Date.Now.Ticks \ 10000000 Mod 100000) * 1000 + Threading.Interlocked.Increment(counter) Mod 1000).ToString("00000000")
    End Function
    Private counter As Integer
End Module

''' <summary>
''' Base of the tests. While a test runs, every message box is answered with the next queued
''' answer (else its first button), and its text is kept in Messages; a form that opens is handed
''' to the action given with OnForm for its type.
''' </summary>
Public MustInherit Class ErpTest
    Implements IDisposable

    Public Messages As New List(Of String)
    Private Answers As New Queue(Of DialogResult)
    Private Handlers As New List(Of KeyValuePair(Of Type, Action(Of Form)))
    Private Seen As New HashSet(Of Form)
    Private Opened As New HashSet(Of Form)
    Private WithEvents Watch As New System.Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        Watch.Start()
    End Sub

    ''' <summary>The answers for the next message boxes, in turn.</summary>
    Public Sub Answer(ByVal ParamArray results() As DialogResult)
        For Each r As DialogResult In results
            Answers.Enqueue(r)
        Next
    End Sub

    ''' <summary>When a form of type T opens, action gets it (once per handler).</summary>
    Public Sub OnForm(Of T As Form)(ByVal action As Action(Of T))
        Handlers.Add(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f) action(DirectCast(f, T))))
    End Sub

    Private Sub Watch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Watch.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            Opened.Add(f)
            If Seen.Contains(f) OrElse Not f.Visible Then Continue For
            If f.GetType.Name = "MessageBoxForm" Then
                Seen.Add(f)
                Messages.Add(MessageText(f))
                Dim r As DialogResult = If(Answers.Count > 0, Answers.Dequeue, DialogResult.None)
                If r = DialogResult.None Then
                    f.AcceptButton.PerformClick()
                Else
                    f.DialogResult = r
                End If
                Continue For
            End If
            For i As Integer = 0 To Handlers.Count - 1
                If Handlers(i).Key.IsInstanceOfType(f) Then
                    Seen.Add(f)
                    Dim act As Action(Of Form) = Handlers(i).Value
                    Handlers.RemoveAt(i)
                    ' Run after this tick, so a message box the action opens is answered too.
                    f.BeginInvoke(Sub() act(f))
                    Exit For
                End If
            Next
        Next
    End Sub

    Private Shared Function MessageText(ByVal f As Form) As String
        For Each fi As Reflection.FieldInfo In f.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If fi.FieldType Is GetType(String) AndAlso fi.Name.Contains("text") Then Return CStr(fi.GetValue(f))
        Next
        Return f.Text
    End Function

    ''' <summary>Raises a control's event as the control itself does (OnLostFocus, OnDoubleClick …).</summary>
    Public Shared Sub Raise(ByVal c As Object, ByVal method As String, Optional ByVal e As EventArgs = Nothing)
        c.GetType.GetMethod(method, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, New Type() {If(e Is Nothing, GetType(EventArgs), e.GetType)}, Nothing).Invoke(c, New Object() {If(e, EventArgs.Empty)})
    End Sub

    ''' <summary>Types text into a cell and leaves it, so the cell is validated; the form then handles what that queued.</summary>
    Public Shared Sub TypeCell(ByVal g As DataGridView, ByVal row As Integer, ByVal col As String, ByVal text As String)
        g.CurrentCell = g.Rows(row).Cells(col)
        g.BeginEdit(True)
        g.EditingControl.Text = text
        g.CurrentCell = g.Rows(row).Cells(If(col = "备注", "产品编号", "备注"))
        Pump()
    End Sub

    ''' <summary>
    ''' Clicks a grid cell with the mouse, as on the real window, and types text into it if given,
    ''' staying in the cell; column -1 is the row's header.
    ''' </summary>
    Public Shared Sub ClickCell(ByVal g As DataGridView, ByVal row As Integer, ByVal col As Integer, Optional ByVal typed As String = Nothing)
        Dim r As Rectangle = g.GetCellDisplayRectangle(col, row, False)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
        g.Focus()
        Raise(g, "OnMouseDown", e)
        Raise(g, "OnMouseUp", e)
        If typed IsNot Nothing Then
            g.BeginEdit(True)
            g.EditingControl.Text = typed
        End If
        Pump()
    End Sub

    ''' <summary>
    ''' Deletes lines of a bill form that holds three, as on the real window, saving after each step:
    ''' the middle line chosen by its row header; the last one clicked in its 数量 cell and typed over
    ''' first; then, on 保存, an empty line left between the line kept and a new one of product. Each
    ''' step gives the form's last message with what the form shows (shown) or what is saved (saved).
    ''' </summary>
    Public Function DeleteLinesAndSave(ByVal g As DataGridView, ByVal deleteRows As ToolStripItem, ByVal addRow As ToolStripItem, ByVal save As ToolStripItem, ByVal product As String, ByVal shown As Func(Of String), ByVal saved As Func(Of String)) As String()
        Dim steps As New List(Of String)
        For Each col As Integer In {-1, g.Columns("数量").Index}
            ClickCell(g, 1, col, If(col < 0, Nothing, "9"))
            Answer(DialogResult.Yes)
            deleteRows.PerformClick()
            steps.Add(Messages.Last & " " & shown())
            save.PerformClick()
            steps.Add(Messages.Last & " " & saved())
        Next
        addRow.PerformClick()
        addRow.PerformClick()
        TypeCell(g, 2, "产品编号", product)
        TypeCell(g, 2, "数量", "1")
        save.PerformClick()
        steps.Add(Messages.Last & " " & saved())
        Return steps.ToArray
    End Function

    ''' <summary>Lets the forms handle their queued events.</summary>
    Public Shared Sub Pump()
        For i As Integer = 1 To 5
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Closes the forms still open and disposes every form the test saw, dialogs and message boxes
    ''' included: left to their finalizers, Mono disposes them while it unloads the tests' domain,
    ''' after the drawing library has shut down, and the run ends in a crash instead of its summary.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Watch.Stop()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            f.Close()
            Opened.Add(f)
        Next
        For Each f As Form In Opened
            f.Dispose()
        Next
    End Sub
End Class
