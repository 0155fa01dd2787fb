' Shared helpers for payable-ledger rows. One method deletes a row from e_PayableReturnItems by
' its RowGuid and writes an audit log entry; the others report whether the logged-in user may
' perform a given action on the payable list. Each permission check passes a fixed key string to
' the login object's Impower and returns False on any exception, after writing the error to file
' and showing a message box. DeleteRowGuid calls IsCanDelPayableList first, so a denied user never
' reaches the DELETE.
Imports Meclass.Share.Login
Public Class PayableList
  ''' <summary>
  ''' Returns True only when the delete permission is granted and the DELETE runs without an
  ''' exception. A denial and a failure both return False after showing a message, so the caller
  ''' cannot tell them apart. A RowGuid that matches no row still returns True, because the row
  ''' count from ExecuteNonQuery is not checked.
  ''' </summary>
  Public Shared Function DeleteRowGuid(ByRef LoginInformation As Meclass.Share.Login, ByVal RowGuidStr As String, ByRef meClassObj As Meclass.MeClass, _
                                                                            ByVal InBillNo As String, _
                                                                      ByRef c As SqlClient.SqlConnection) As Boolean
    Dim meClassInstance As Meclass.MeClass = meClassObj
    Dim UserLoginInformation As Meclass.Share.Login = LoginInformation
    Dim cn As SqlClient.SqlConnection = c
    Dim da As New SqlClient.SqlDataAdapter
    Try
      ' Only a closed connection is given the connection string and opened; any other state is
      ' used as it is. The connection is not closed here, so it stays open for the caller after
      ' both success and failure.
      If cn.State = ConnectionState.Closed Then
        cn.ConnectionString = meClassInstance.SqlCnnTxt
        cn.Open()
      End If

      '获取是否有权限删除标记
      If IsCanDelPayableList(UserLoginInformation, meClassInstance, cn) = False Then
        MsgBox("您没有权限做删除操作。", MsgBoxStyle.Exclamation, "提示窗口")
        Return False
      End If

      Dim strSql As String = "delete from e_PayableReturnItems where RowGuid=@RowGuid"
      da.DeleteCommand = New SqlClient.SqlCommand(strSql, cn)
      ' The RowGuid is trimmed before binding, so " abc " matches "abc". A Nothing RowGuidStr
      ' throws on Trim, and the Catch turns that into False.
      da.DeleteCommand.Parameters.AddWithValue("@RowGuid", RowGuidStr.Trim())
      da.DeleteCommand.ExecuteNonQuery()
      ' The log entry is written only after the DELETE has run, so denied or failed deletes leave
      ' no entry. InBillNo is used only in this log text.
      meClassInstance.WriteSqlLog(UserLoginInformation.UserName, Date.Now, "删除应付款项的流水帐条目，关联的入库单为［" & InBillNo.Trim() & "］，行标号为［" & RowGuidStr.Trim() & "］。")
      Return True
    Catch ex As Exception
      ' The message is shown to the user first and the error is then written to file, and False is
      ' returned.
      meClassInstance.MsgboxShow("删除数据时发生意外。", ex.Message, "", MessageBoxIcon.Exclamation, False)
      meClassInstance.ErrWriteToFile(ex.Message, ex.StackTrace)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Looks only at Impower("NewPayableList"); the meClassObj argument is used only when reporting
  ''' an error.
  ''' </summary>
  Public Shared Function IsCanNewPayableList(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
    Dim meClassInstance As Meclass.MeClass = meClassObj
    Dim UserLoginInformation As Meclass.Share.Login = LoginInformation
    Dim cn As SqlClient.SqlConnection = c
    Try
      ' Comparing with True means any result other than True yields False.
      If UserLoginInformation.Impower("NewPayableList") = True Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      ' Unlike DeleteRowGuid, this path uses a plain MsgBox and writes to file before showing it.
      meClassInstance.ErrWriteToFile(ex.Message, ex.StackTrace)
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Uses key "DeletePayableList", and DeleteRowGuid calls it before deleting.
  ''' </summary>
  Public Shared Function IsCanDelPayableList(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
    Dim meClassInstance As Meclass.MeClass = meClassObj
    Dim UserLoginInformation As Meclass.Share.Login = LoginInformation
    Dim cn As SqlClient.SqlConnection = c
    Try
      If UserLoginInformation.Impower("DeletePayableList") = True Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      meClassInstance.ErrWriteToFile(ex.Message, ex.StackTrace)
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Uses key "UpdatePayableList"; it has the same error handling as the other checks.
  ''' </summary>
  Public Shared Function IsCanUpdatePayableList(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
    Dim meClassInstance As Meclass.MeClass = meClassObj
    Dim UserLoginInformation As Meclass.Share.Login = LoginInformation
    Dim cn As SqlClient.SqlConnection = c
    Try
      If UserLoginInformation.Impower("UpdatePayableList") = True Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      meClassInstance.ErrWriteToFile(ex.Message, ex.StackTrace)
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Uses key "ListPayableList".
  ''' </summary>
  Public Shared Function IsCanListPayableList(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
    Dim meClassInstance As Meclass.MeClass = meClassObj
    Dim UserLoginInformation As Meclass.Share.Login = LoginInformation
    Dim cn As SqlClient.SqlConnection = c
    Try
      If UserLoginInformation.Impower("ListPayableList") = True Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      meClassInstance.ErrWriteToFile(ex.Message, ex.StackTrace)
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Uses key "PrintPayableList".
  ''' </summary>
  Public Shared Function IsCanPrintPayableList(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
    Dim meClassInstance As Meclass.MeClass = meClassObj
    Dim UserLoginInformation As Meclass.Share.Login = LoginInformation
    Dim cn As SqlClient.SqlConnection = c
    Try
      If UserLoginInformation.Impower("PrintPayableList") = True Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      meClassInstance.ErrWriteToFile(ex.Message, ex.StackTrace)
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Uses key "ToExcelPayableList"; an exception from Impower yields False, the same as a denial.
  ''' </summary>
  Public Shared Function IsCanToExcelPayableList(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
    Dim meClassInstance As Meclass.MeClass = meClassObj
    Dim UserLoginInformation As Meclass.Share.Login = LoginInformation
    Dim cn As SqlClient.SqlConnection = c
    Try
      If UserLoginInformation.Impower("ToExcelPayableList") = True Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      meClassInstance.ErrWriteToFile(ex.Message, ex.StackTrace)
      MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
      Return False
    End Try
  End Function

End Class
