' Looks up product and product-class data in SQL Server and builds hierarchical names from
' segmented class numbers. A class number is split into levels, and each level's segment length
' comes from the CLASSNO1, CLASSNO2, ... rows of b_longset. Level finds how many levels a code
' spans, and LevelFullLong gives the prefix length for a level. GetFullClassName combines the two
' to look up each ancestor class name and join the names with a separator the caller chooses.
' Every lookup reuses the caller's SqlConnection, opening it with the MeClass connection text when
' it is closed and leaving it open; errors are shown, logged through ErrWriteToFile and turned
' into 0, an empty string or False.
Imports System.Data.SqlClient
Imports System.Math
Imports Meclass.Share

Public Class Share
    ''' <summary>
    ''' Returns the level whose cumulative segment length equals the length of ClassNo, or 0 if no
    ''' level matches or an error occurs. Example: with CLASSNO1 long 2 and CLASSNO2 long 3, a
    ''' five-character code gives 2, a two-character code gives 1 and a four-character code gives 0.
    ''' </summary>
    Public Shared Function Level(ByVal ClassNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Integer
        Dim cnt As Integer = 1
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim ds As New DataSet
            ' The connection object is the caller's own, so opening it here also opens it for the
            ' caller, and it stays open for later lookups.
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = Mycls.SqlCnnTxt
                sqlc.Open()
            End If

            ' Rows are ordered by name, but the loops below match each level by exact name, so the
            ' result does not depend on this order.
            ada.SelectCommand = New SqlCommand("select * from b_longset where upper(name) like 'ClASSNO%' order by name asc", sqlc)
            If Not ds.Tables("lg") Is Nothing Then ds.Tables("lg").Clear()
            ada.Fill(ds, "lg")
            Dim len As Integer = ClassNo.Length
            Dim TmpLen As Integer = 0
            Dim b As Boolean = False
            ' Levels are tried from 1 up to the number of level rows, and each pass adds the
            ' length of level cnt to the running total.
            For cnt = 1 To ds.Tables("lg").Rows.Count
                Dim dr As DataRow
                For Each dr In ds.Tables("lg").Rows
                    ' If no row is named CLASSNO plus cnt, nothing is added or compared on this
                    ' pass.
                    If dr("name").ToString.Trim.ToUpper = "CLASSNO" & cnt.ToString.Trim Then
                        TmpLen = TmpLen + dr("long")
                        If len = TmpLen Then
                            b = True
                            ' Exit For leaves only the inner For Each; the check after it then
                            ' ends the outer loop, so cnt keeps the matching level.
                            Exit For
                        End If
                    End If
                Next
                If b = True Then Exit For
            Next
            ' After a full run without a match, VB leaves cnt one past the loop bound, so it is
            ' reset to 0 here.
            If Not b Then cnt = 0
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            cnt = 0
        End Try
        Return cnt
    End Function
    ''' <summary>
    ''' Counts the b_longset rows that match the level-name pattern, which is the number of
    ''' configured levels; duplicate names would each be counted, and an error gives 0.
    ''' </summary>
    Public Shared Function LevelCount(ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Integer
        Dim cnt As Integer = 0
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim ds As New DataSet
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = Mycls.SqlCnnTxt
                sqlc.Open()
            End If
            If Not ds.Tables("cnt") Is Nothing Then ds.Tables("cnt").Clear()
            ada.SelectCommand = New SqlCommand("select * from b_longset where upper(name) like 'ClASSNO%'", sqlc)
            ada.Fill(ds, "cnt")
            cnt = ds.Tables("cnt").Rows.Count
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            cnt = 0
        End Try
        Return cnt
    End Function

    ''' <summary>
    ''' Sums the segment lengths of levels 1 through level, giving the prefix length of a class
    ''' number at that level. Example: lengths 2, 3 and 4 with level 2 give 5. Returns 0 when level
    ''' is below 1, when any level in the range has no row, or on error.
    ''' </summary>
    Public Shared Function LevelFullLong(ByVal level As Integer, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Integer
        Dim payToatalLong As Integer = 0 '分类编号总的长度
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim ds As New DataSet
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = Mycls.SqlCnnTxt
                sqlc.Open()
            End If

            If Not ds.Tables("cnt") Is Nothing Then ds.Tables("cnt").Clear()
            ada.SelectCommand = New SqlCommand("select * from b_longset where upper(name) like 'ClASSNO%'", sqlc)
            ada.Fill(ds, "cnt")
            Dim cnt As Integer = 1
            For cnt = 1 To level
                Dim bl As Boolean = False
                Dim dr As DataRow
                For Each dr In ds.Tables("cnt").Rows
                    If dr("name").ToString.Trim.ToUpper = "CLASSNO" & cnt.ToString.Trim Then
                        ' Duplicate rows for the same level would both be added to the total.
                        payToatalLong = payToatalLong + dr("long")
                        bl = True
                    End If
                Next
                ' A gap in the level rows makes the prefix length meaningless, so 0 is returned
                ' instead of a partial sum.
                If bl = False Then
                    payToatalLong = 0
                    Exit For
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            payToatalLong = 0
        End Try
        Return payToatalLong
    End Function

    ''' <summary>
    ''' Returns the trimmed dwno of the first product row whose No equals the trimmed ProductNo;
    ''' returns an empty string when no row is found or the query fails.
    ''' </summary>
    Public Shared Function GetUnitNo(ByVal ProductNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim str As String = ""
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim conn As String = Mycls.SqlCnnTxt
            Dim tb As New DataTable
            Dim sqlstr As String = "select  dwno from b_Product where No=@No"
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = conn
                sqlc.Open()
            End If
            ada.SelectCommand = New SqlCommand(sqlstr, sqlc)
            ' The number is trimmed before binding, so surrounding spaces in the input do not
            ' affect the match.
            ada.SelectCommand.Parameters.AddWithValue("@No", ProductNo.Trim)
            ada.Fill(tb)
            If tb.Rows.Count > 0 Then
                str = tb.Rows(0)("dwno").ToString.Trim
            Else
                str = ""
            End If
        Catch ex As Exception
            str = ""
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return str.Trim
    End Function

    ''' <summary>
    ''' Uses the same lookup pattern as GetUnitNo but returns the product's RowGuid column as a
    ''' trimmed string.
    ''' </summary>
    Public Shared Function GetProductRowGuid(ByVal ProductNO As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim str As String = ""
        Dim Mycls As Meclass.MeClass = meClassObj

        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim conn As String = Mycls.SqlcnnTxt
            Dim tb As New DataTable
            Dim sqlstr As String = "select  RowGuid from b_Product where No=@No"
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = conn
                sqlc.Open()
            End If
            ada.SelectCommand = New SqlCommand(sqlstr, sqlc)
            ada.SelectCommand.Parameters.AddWithValue("@No", ProductNO.Trim)
            ada.Fill(tb)
            ' DataTable column lookup by name ignores case here, so rowguid finds the RowGuid
            ' column.
            If tb.Rows.Count > 0 Then str = tb.Rows(0)("rowguid").ToString.Trim Else str = ""
        Catch ex As Exception
            str = ""
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return str.Trim
    End Function
    ''' <summary>
    ''' Looks up a product class's RowGuid by exact ClassNo; returns an empty string if the class is
    ''' not found or the query fails.
    ''' </summary>
    Public Shared Function GetProductClassRowGuid(ByVal ProductClassNO As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim str As String = ""
        Dim Mycls As Meclass.MeClass = meClassObj

        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim conn As String = Mycls.SqlCnnTxt
            Dim tb As New DataTable
            Dim sqlstr As String = "select  RowGuid from b_Productclass where ClassNo=@ClassNo"
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = conn
                sqlc.Open()
            End If
            ada.SelectCommand = New SqlCommand(sqlstr, sqlc)
            ada.SelectCommand.Parameters.AddWithValue("@ClassNo", ProductClassNO.Trim)
            ada.Fill(tb)
            If tb.Rows.Count > 0 Then
                str = tb.Rows(0)("rowguid").ToString.Trim
            Else
                str = ""
            End If
        Catch ex As Exception
            str = ""
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return str.Trim
    End Function


    ''' <summary>
    ''' Returns the product's trimmed ProductName; an unknown number or a failed query gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetProductName(ByVal ProductNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim pname As String = String.Empty
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim conn As String = Mycls.SqlCnnTxt
            Dim tb As New DataTable
            Dim sqlstr As String = "select ProductName from b_product where no=@No"
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = conn
                sqlc.Open()
            End If
            ada.SelectCommand = New SqlCommand(sqlstr, sqlc)
            ada.SelectCommand.Parameters.AddWithValue("@No", ProductNo.Trim)
            ada.Fill(tb)
            If tb.Rows.Count > 0 Then
                pname = tb.Rows(0)("ProductName").ToString.Trim
            Else
                pname = ""
            End If
        Catch ex As Exception
            pname = ""
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return pname.Trim
    End Function

    ''' <summary>
    ''' Returns the name of a single class node by exact ClassNo; GetFullClassName calls it once for
    ''' each prefix of a code.
    ''' </summary>
    Public Shared Function GetProductClassName(ByVal ClassNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim pname As String = String.Empty
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim conn As String = Mycls.SqlCnnTxt
            Dim tb As New DataTable
            Dim sqlstr As String = "select ClassName from b_productClass where ClassNo=@ClassNo"
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = conn
                sqlc.Open()
            End If
            ada.SelectCommand = New SqlCommand(sqlstr, sqlc)
            ada.SelectCommand.Parameters.AddWithValue("@ClassNo", ClassNo.Trim)
            ada.Fill(tb)
            If tb.Rows.Count > 0 Then
                pname = tb.Rows(0)("ClassName").ToString.Trim
            Else
                pname = ""
            End If
        Catch ex As Exception
            pname = ""
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return pname.Trim
    End Function

    ''' <summary>
    ''' Builds the full class path by looking up the name of every prefix of ClassNo, from level 1
    ''' to the code's own level, and joining the names with ConnectString. Example: code 01002 with
    ''' level lengths 2 and 3 looks up 01 and 01002 and yields name1 &amp; ConnectString &amp;
    ''' name2. If Level returns 0, the loop does not run and the result is empty.
    ''' </summary>
    Public Shared Function GetFullClassName(ByVal ClassNo As String, ByVal ConnectString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim a As String = String.Empty
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim lvl As Integer
            Dim len As Integer
            ' The loop bound is evaluated once, so Level queries b_longset once, while
            ' LevelFullLong queries it again for every level.
            For lvl = 1 To Level(ClassNo.Trim, Mycls, c)
                len = LevelFullLong(lvl, Mycls, c)
                ' The separator is added only once a is non-empty, so if the first name looked up
                ' is empty, the next name starts the string without a leading separator.
                If a = String.Empty Then
                    ' The prefix length is never longer than the code, because Level returns a
                    ' level only when the cumulative length equals the code's length, and
                    ' LevelFullLong returns 0 on failure.
                    a = Share.GetProductClassName(ClassNo.Trim.Substring(0, len), Mycls, c)
                Else
                    a = a & ConnectString & Share.GetProductClassName(ClassNo.Trim.Substring(0, len), Mycls, c)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return a.Trim
    End Function

    ''' <summary>
    ''' Returns the ClassNo stored on the product row; returns an empty string if the product is not
    ''' found or the query fails.
    ''' </summary>
    Public Shared Function GetClassNoOf(ByVal ProductNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim str As String = String.Empty
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim sqlc As SqlConnection = c
            Dim ada As New SqlDataAdapter
            Dim conn As String = Mycls.SqlCnnTxt
            Dim tb As New DataTable
            Dim sqlstr As String = "select ClassNo from b_product where no=@No"
            If sqlc.State = ConnectionState.Closed Then
                sqlc.ConnectionString = conn
                sqlc.Open()
            End If
            ada.SelectCommand = New SqlCommand(sqlstr, sqlc)
            ada.SelectCommand.Parameters.AddWithValue("@No", ProductNo.Trim)
            ada.Fill(tb)
            If tb.Rows.Count > 0 Then
                str = tb.Rows(0)("ClassNo").ToString.Trim
            Else
                str = ""
            End If
        Catch ex As Exception
            str = ""
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return str.Trim
    End Function

    ''' <summary>
    ''' Resolves the product's class number first and then passes it to GetFullClassName to build
    ''' the class path; each step catches its own errors and yields an empty string on failure.
    ''' </summary>
    Public Shared Function GetFullClassNameFromProductNo(ByVal ProductNo As String, ByVal ConnectString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim str As String = String.Empty
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim ClassNo As String = GetClassNoOf(ProductNo.Trim, Mycls, c)
            str = GetFullClassName(ClassNo, ConnectString, Mycls, c)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return str.Trim
    End Function

    ''' <summary>
    ''' Returns the full class path, then the separator, then the product name, or just the product
    ''' name when the path is empty. Example: path A\B and name C give A\B\C with a backslash
    ''' separator.
    ''' </summary>
    Public Shared Function GetFullProductName(ByVal ProductNo As String, ByVal ConnectString As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As String
        Dim str As String = String.Empty
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            Dim ClassFName As String = GetFullClassNameFromProductNo(ProductNo, ConnectString, Mycls, c)
            If ClassFName.Trim <> String.Empty Then
                str = ClassFName & ConnectString & GetProductName(ProductNo.Trim, Mycls, c)
            Else
                str = GetProductName(ProductNo.Trim, Mycls, c)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return str.Trim
    End Function
End Class

Namespace ShareImpower
''' <summary>
''' Permission checks for product actions; each one passes the trimmed user number and a fixed right
''' name to ReadImpower, and any exception is shown, logged with ex.Source and treated as no
''' permission.
''' </summary>
Public Class Impower
    ''' <summary>
    ''' UserNo is passed ByRef but only read, so the caller's string is never changed.
    ''' </summary>
    Public Shared Function isCanCreateProduct(ByRef UserNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim a As Boolean = False
        Dim sqlc As SqlConnection = c
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            If Mycls.ReadImpower(UserNo.Trim, "NewProduct") Then
                a = True
            Else
                a = False
            End If
        Catch ex As Exception
            a = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.Source)
        End Try
        Return a
    End Function
    Public Shared Function isCanEditProduct(ByRef UserNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim a As Boolean = False
        Dim sqlc As SqlConnection = c
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            If Mycls.ReadImpower(UserNo.Trim, "EditProduct") Then
                a = True
            Else
                a = False
            End If
        Catch ex As Exception
            a = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.Source)
        End Try
        Return a
    End Function
    Public Shared Function isCanDeleteProduct(ByRef UserNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim a As Boolean = False
        Dim sqlc As SqlConnection = c
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            If Mycls.ReadImpower(UserNo.Trim, "DeleteProduct") Then
                a = True
            Else
                a = False
            End If
        Catch ex As Exception
            a = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.Source)
        End Try
        Return a
    End Function
    Public Shared Function isCanPrintProduct(ByRef UserNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim a As Boolean = False
        Dim sqlc As SqlConnection = c
        Dim Mycls As Meclass.MeClass = meClassObj
        Try
            If Mycls.ReadImpower(UserNo.Trim, "PrintProduct") Then
                a = True
            Else
                a = False
            End If
        Catch ex As Exception
            a = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Mycls.ErrWriteToFile(ex.Message, ex.Source)
        End Try
        Return a
    End Function
End Class
End Namespace

''' <summary>
''' Holds the resolved names of one product. The constructors that take a number load it at once
''' through Refresh, while the first constructor needs ProductNo set before Refresh is called. All
''' lookups go through the connection and MeClass passed to the constructor.
''' </summary>
Public Class ProductSet
    ''' <summary>
    ''' The caller's connection, held by reference; Refresh and the Share lookups may open it and
    ''' leave it open.
    ''' </summary>
    Private objcnn As SqlConnection
    Private mycls As Meclass.MeClass
    ''' <summary>
    ''' Set by Refresh: True only after a product row was found and its fields were filled; read
    ''' through isLegal.
    ''' </summary>
    Private isOk As Boolean = False
    Private ConnectString As String = "\" '两级名称之间的连接符，默认是"\"

    Public Sub New(ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ConnectString = "\"
        objcnn = c
        mycls = meClassObj
    End Sub

    Public Sub New(ByVal No As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ProductNo = No.Trim
        ConnectString = "\"
        objcnn = c
        mycls = meClassObj
        Refresh()
    End Sub


    ''' <summary>
    ''' Lets the caller choose the separator used in the full names; it is trimmed, so a separator
    ''' made only of spaces becomes empty.
    ''' </summary>
    Public Sub New(ByVal No As String, ByVal ConnectStr As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
        ProductNo = No.Trim
        ConnectString = ConnectStr.Trim
        objcnn = c
        mycls = meClassObj
        Refresh()
    End Sub

    ''' <summary>
    ''' Changing the separator does not rebuild ProductFullName or ProductFullSortName; call Refresh
    ''' afterwards to apply it.
    ''' </summary>
    Public Property ConnString() As String
        Get
            Return ConnectString
        End Get
        Set(ByVal Value As String)
            ConnectString = Value.ToString.Trim
        End Set
    End Property

    ''' <summary>
    ''' Reloads the product row for ProductNo and fills each name field; several of the fields come
    ''' from separate queries made by the Share helpers.
    ''' </summary>
    Public Sub Refresh()
        ' An empty number leaves every field and isOk as they were.
        If ProductNo.Trim = String.Empty Then Exit Sub '无效的商品编号
        Dim adp As SqlDataAdapter = New SqlDataAdapter()
        Dim ds As DataTable = New DataTable()
        Try
            If objcnn.State = ConnectionState.Closed Then
                objcnn.ConnectionString = mycls.SqlCnnTxt
                objcnn.Open()
            End If
            adp.SelectCommand = New SqlCommand("select No,ProductName,DwNo,ClassNo from b_Product where No=@No", objcnn)
            adp.SelectCommand.Parameters.AddWithValue("@No", ProductNo.Trim)
            adp.Fill(ds)
            ' When no row is found only isOk changes, so the fields keep the values from any
            ' earlier successful Refresh.
            If ds.Rows.Count > 0 Then
                ProductName = ds.Rows(0)("ProductName").ToString.Trim
                ' The unit name is looked up through Meclass.Share.Unit using the DwNo read from
                ' the same row.
                ProductDw = Meclass.Share.Unit.GetUnitName(ds.Rows(0)("DwNo").ToString.Trim, mycls, objcnn)
                ' ProductFullName is rebuilt from ProductNo with its own queries rather than from
                ' the row just read.
                ProductFullName = Share.GetFullProductName(ProductNo, ConnectString, mycls, objcnn)
                ProductSortNo = ds.Rows(0)("ClassNo").ToString.Trim
                ProductSortName = Share.GetProductClassName(ProductSortNo, mycls, objcnn)
                ProductFullSortName = Share.GetFullClassName(ProductSortNo, ConnectString, mycls, objcnn)
                isOk = True
                Exit Sub
            End If
            isOk = False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            isOk = False
        End Try
    End Sub

    ''' <summary>
    ''' Declared without an As clause, so it returns an Object holding the Boolean isOk.
    ''' </summary>
    Public ReadOnly Property isLegal()
        Get
            Return isOk
        End Get
    End Property

    Public ProductNo As String
    Public ProductName As String
    Public ProductDw As String
    Public ProductFullName As String
    Public ProductSortNo As String
    Public ProductSortName As String
    Public ProductFullSortName As String
    Public Count As Double
End Class
