' Permission checks and deletion for receivable ledger entries. DeleteRowGuid opens the caller's
' connection if it is closed and asks IsCanDelReceiveList for permission. It then runs a
' parameterized delete on e_ReceivableReturnItems and writes an audit entry through the MeClass
' object. Each IsCan function maps one operation to a permission key passed to Login.Impower. If
' that call throws, the function logs the error, shows a message box and returns False.
Imports System.Data.SqlClient
Imports Meclass.Share

Public Class ReceiveList

    ''' <summary>
    ''' Returns True once the delete and the log write have both run. Returns False if permission is
    ''' denied or anything throws, after showing a message. The connection is opened here when
    ''' closed and is left open, so the caller keeps ownership of closing it.
    ''' </summary>
    Public Shared Function DeleteRowGuid(ByRef LoginInformation As Login, ByVal RowGuidStr As String, ByRef meClassObj As Meclass.MeClass, _
                                         ByVal OutBillNo As String, ByRef c As SqlConnection) As Boolean
        Dim CnnStr As SqlConnection, Lg As Login, myAdapter As SqlDataAdapter, mn As Meclass.MeClass, sqlTxt As String

        CnnStr = c
        mn = meClassObj
        myAdapter = New SqlDataAdapter
        Lg = LoginInformation
        Try
            ' Only a closed connection is given mn.SqlCnnTxt and opened, so a connection the
            ' caller already opened is reused as is.
            If CnnStr.State = ConnectionState.Closed Then
                CnnStr.ConnectionString = mn.SqlCnnTxt
                CnnStr.Open()
            End If
            ' The permission check comes before any SQL, so a user without the DeleteReceiveList
            ' right never reaches the delete statement.
            If Not ReceiveList.IsCanDelReceiveList(Lg, mn, CnnStr) Then
                MsgBox("您没有权限做删除操作。", MsgBoxStyle.Exclamation, "提示窗口")
                Return False
            End If
            sqlTxt = "delete from e_ReceivableReturnItems where RowGuid=@RowGuid"
            myAdapter.DeleteCommand = New SqlCommand(sqlTxt, CnnStr)
            ' The row id is trimmed before binding. A delete that matches zero rows raises no
            ' error, so the method still returns True.
            myAdapter.DeleteCommand.Parameters.AddWithValue("@RowGuid", RowGuidStr.Trim)
            myAdapter.DeleteCommand.ExecuteNonQuery()
            ' OutBillNo is used only in this log text. If .Trim throws here, the row is already
            ' deleted but the Catch returns False.
            mn.WriteSqlLog(Lg.UserName, Date.Now, "删除应收款项的流水帐条目，关联的出库单为［" & OutBillNo.Trim & "］，行标号为［" & RowGuidStr.Trim & "］。")
            Return True
        Catch ex As Exception
            mn.MsgboxShow("删除应收款项的流水帐条目时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
            mn.ErrWriteToFile(ex.Message, ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Result equals Lg.Impower("NewReceiveList"). The connection argument is assigned but plays no
    ''' part in the decision.
    ''' </summary>
    Public Shared Function IsCanNewReceiveList(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim mn As Meclass.MeClass, Lg As Login, CnnStr As SqlConnection
        mn = meClassObj
        Lg = LoginInformation
        CnnStr = c
        Try
            If Lg.Impower("NewReceiveList") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            mn.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DeleteRowGuid uses this as its gate. The result equals Lg.Impower("DeleteReceiveList"), or
    ''' False when that call throws.
    ''' </summary>
    Public Shared Function IsCanDelReceiveList(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim mn As Meclass.MeClass, Lg As Login, CnnStr As SqlConnection
        mn = meClassObj
        Lg = LoginInformation
        CnnStr = c
        Try
            If Lg.Impower("DeleteReceiveList") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            mn.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Result equals Lg.Impower("UpdateReceiveList"). Any exception is written to the error file
    ''' and shown before False is returned.
    ''' </summary>
    Public Shared Function IsCanUpdateReceiveList(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim mn As Meclass.MeClass, Lg As Login, CnnStr As SqlConnection
        mn = meClassObj
        Lg = LoginInformation
        CnnStr = c
        Try
            If Lg.Impower("UpdateReceiveList") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            mn.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Result equals Lg.Impower("ListReceiveList"), with the same exception handling as the other
    ''' checks.
    ''' </summary>
    Public Shared Function IsCanListReceiveList(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim mn As Meclass.MeClass, Lg As Login, CnnStr As SqlConnection
        mn = meClassObj
        Lg = LoginInformation
        CnnStr = c
        Try
            If Lg.Impower("ListReceiveList") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            mn.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Result equals Lg.Impower("PrintReceiveList"). Any exception yields False.
    ''' </summary>
    Public Shared Function IsCanPrintReceiveList(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim mn As Meclass.MeClass, Lg As Login, CnnStr As SqlConnection
        mn = meClassObj
        Lg = LoginInformation
        CnnStr = c
        Try
            If Lg.Impower("PrintReceiveList") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            mn.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Result equals Lg.Impower("ToExcelReceiveList"). Any exception yields False after logging and
    ''' a message box.
    ''' </summary>
    Public Shared Function IsCanToExcelReceiveList(ByRef LoginInformation As Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean
        Dim mn As Meclass.MeClass, Lg As Login, CnnStr As SqlConnection
        mn = meClassObj
        Lg = LoginInformation
        CnnStr = c
        Try
            If Lg.Impower("ToExcelReceiveList") Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            mn.ErrWriteToFile(ex.Message, ex.StackTrace)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            Return False
        End Try
    End Function


End Class
