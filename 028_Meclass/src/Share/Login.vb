Namespace Share
    ''' <summary>The logged-in user: number, name, department and rights.</summary>
    Public Class Login
        ''' <summary>
        ''' Set once in New from b_users and b_bm; the properties below only read them.
        ''' </summary>
        Private _UserNo, _UserName, _BmNo, _BmName As String
        ''' <summary>
        ''' Kept trimmed and upper-cased, so Impower can compare without regard to letter case.
        ''' </summary>
        Private Rights As New List(Of String)

        ''' <summary>Reads the user, the department and the rights of userNo.</summary>
        Public Sub New(ByVal userNo As String, ByRef mc As MeClass, ByRef c As SqlConnection)
            Using cn As New SqlConnection(mc.SqlCnnTxt)
                ' The left join still finds a user whose department is missing from b_bm; BmName
                ' then reads as an empty string.
                Dim adp As New SqlDataAdapter("select b_users.UserNo,b_users.UserName,b_users.BmNo,b_bm.BmName from b_users left outer join b_bm on b_users.BmNo=b_bm.BmNo where b_users.UserNo=@UserNo", cn)
                adp.SelectCommand.Parameters.AddWithValue("@UserNo", userNo.Trim)
                Dim dt As New DataTable
                adp.Fill(dt)
                ' An unknown number throws, so a Login always holds an existing user.
                If dt.Rows.Count = 0 Then Throw New ArgumentException("没有这个用户：" & userNo)
                _UserNo = dt.Rows(0)("UserNo").ToString.Trim
                _UserName = dt.Rows(0)("UserName").ToString.Trim
                _BmNo = dt.Rows(0)("BmNo").ToString.Trim
                _BmName = dt.Rows(0)("BmName").ToString.Trim
                ' Reuses the same connection; it is never opened by hand, so each Fill opens and
                ' closes it.
                adp = New SqlDataAdapter("select ImpowerName from b_UserImpower where UserNo=@UserNo", cn)
                ' Uses the trimmed number as stored in b_users.
                adp.SelectCommand.Parameters.AddWithValue("@UserNo", _UserNo)
                dt = New DataTable
                adp.Fill(dt)
                For Each dr As DataRow In dt.Rows
                    Rights.Add(dr("ImpowerName").ToString.Trim.ToUpperInvariant)
                Next
            End Using
        End Sub

        ''' <summary>Checks the user number and password against b_users; Nothing when they don't match.</summary>
        Public Shared Function CheckLogin(ByVal userNo As String, ByVal password As String, ByRef mc As MeClass, ByRef c As SqlConnection) As Login
            Using cn As New SqlConnection(mc.SqlCnnTxt)
                ' Both number and password must match one row; the number is trimmed, the password
                ' is passed as typed.
                Dim adp As New SqlDataAdapter("select UserNo from b_users where UserNo=@UserNo and Password=@Password", cn)
                adp.SelectCommand.Parameters.AddWithValue("@UserNo", userNo.Trim)
                adp.SelectCommand.Parameters.AddWithValue("@Password", password)
                Dim dt As New DataTable
                adp.Fill(dt)
                ' No matching row returns Nothing and no Login is built.
                If dt.Rows.Count = 0 Then Return Nothing
            End Using
            ' The full user is read by New after the check's connection is disposed.
            Return New Login(userNo, mc, c)
        End Function

        Public ReadOnly Property UserNo() As String
            Get
                Return _UserNo
            End Get
        End Property

        Public ReadOnly Property UserName() As String
            Get
                Return _UserName
            End Get
        End Property

        Public ReadOnly Property BmNo() As String
            Get
                Return _BmNo
            End Get
        End Property

        Public ReadOnly Property BmName() As String
            Get
                Return _BmName
            End Get
        End Property

        ''' <summary>Whether the user holds the right (the keys of b_UserImpower, any letter case).</summary>
        Public Function Impower(ByVal right As String) As Boolean
            ' The asked right is trimmed and upper-cased like the stored ones, so a stored "Sale"
            ' matches Impower(" sale ").
            Return Rights.Contains(right.Trim.ToUpperInvariant)
        End Function
    End Class
End Namespace
