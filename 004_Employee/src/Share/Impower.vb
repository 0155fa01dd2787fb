' Decides whether the logged-in user may create, delete, edit, print or set dimission on
' employees. Each function passes one fixed permission name to the Login object's Impower and
' returns that result. If the call throws, the function shows the message in a modal box, writes
' the message and stack trace through ErrWriteToFile, and returns False. The caller therefore sees
' an error as a denial. The ByRef arguments are only copied into locals, so the caller's variables
' are never reassigned.
Namespace Share
Public Class Impower
    ''' <summary>
    ''' Checks the "NewEmployee" permission. The result is True only when Impower returns True for
    ''' it.
    ''' </summary>
    Public Shared Function isCanCreateEmployee(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim isCan As Boolean = False
        Dim lcn As Meclass.Share.Login = LoginInformation
        Dim lconn As SqlClient.SqlConnection = c
        Dim lmec As Meclass.MeClass = meClassObj
        Try
            If lcn.Impower("NewEmployee") Then
                isCan = True
            Else
                isCan = False
            End If
        Catch ex As Exception
            isCan = False
            ' The modal box waits for the user before the error is logged. Execution then falls
            ' through and returns False.
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            lmec.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return isCan
    End Function

    ''' <summary>
    ''' Checks the "DeleteEmployee" permission, using the same handling as the create check.
    ''' </summary>
    Public Shared Function isCanDeleteEmployee(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim isCan As Boolean = False
        Dim lcn As Meclass.Share.Login = LoginInformation
        Dim lconn As SqlClient.SqlConnection = c
        Dim lmec As Meclass.MeClass = meClassObj
        Try
            If lcn.Impower("DeleteEmployee") Then
                isCan = True
            Else
                isCan = False
            End If
        Catch ex As Exception
            isCan = False
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            lmec.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return isCan
    End Function

    ''' <summary>
    ''' Checks the "EditEmployee" permission. On an exception the result is False and the error is
    ''' both shown and logged.
    ''' </summary>
    Public Shared Function isCanEditEmployee(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim isCan As Boolean = False
        Dim lcn As Meclass.Share.Login = LoginInformation
        Dim lconn As SqlClient.SqlConnection = c
        Dim lmec As Meclass.MeClass = meClassObj
        Try
            If lcn.Impower("EditEmployee") Then
                isCan = True
            Else
                isCan = False
            End If
        Catch ex As Exception
            isCan = False
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            lmec.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return isCan
    End Function

    ''' <summary>
    ''' Checks the "PrintEmployee" permission, with the same fallback to False on any exception.
    ''' </summary>
    Public Shared Function isCanPrintEmployee(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim isCan As Boolean = False
        Dim lcn As Meclass.Share.Login = LoginInformation
        Dim lconn As SqlClient.SqlConnection = c
        Dim lmec As Meclass.MeClass = meClassObj
        Try
            If lcn.Impower("PrintEmployee") Then
                isCan = True
            Else
                isCan = False
            End If
        Catch ex As Exception
            isCan = False
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            lmec.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return isCan
    End Function

    ''' <summary>
    ''' The permission key is "DimissionEmployee", which does not follow the function's name. A new
    ''' or renamed key must match exactly what Login.Impower expects.
    ''' </summary>
    Public Shared Function isCanDimissionSetEmployee(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlClient.SqlConnection) As Boolean
        Dim isCan As Boolean = False
        Dim lcn As Meclass.Share.Login = LoginInformation
        Dim lconn As SqlClient.SqlConnection = c
        Dim lmec As Meclass.MeClass = meClassObj
        Try
            If lcn.Impower("DimissionEmployee") Then
                isCan = True
            Else
                isCan = False
            End If
        Catch ex As Exception
            isCan = False
            MsgBox(ex.Message, vbExclamation, "提示窗口")
            lmec.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return isCan
    End Function

End Class
End Namespace
