' Two shared functions check whether the logged-in user holds a given permission key by calling
' the login's Impower lookup, and return True or False. If the lookup throws, the error is logged
' through the passed MeClass object's ErrWriteToFile and the result is False, so callers get a
' plain denial rather than an exception.
Imports Product.Share
Public Class Share

    '该公开模块用于该命名空间下的所有窗体的共用函数，公有数据等

    '判断登录用户是否具有"产成品入库"的权限
    Public Shared Function IsCanProductCount(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As System.Data.SqlClient.SqlConnection)
        Dim Re_Boo As Boolean = False
        Dim meClassRef As Meclass.MeClass = meClassObj
        Try
            ' The permission key checked here is "ProductOutCount"; on True, Exit Try skips the
            ' Catch and goes straight to the Return.
            If LoginInformation.Impower("ProductOutCount") Then
                Re_Boo = True
                Exit Try
            Else
                Re_Boo = False
            End If
        Catch ex As Exception
            Re_Boo = False
            meClassRef.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return Re_Boo
    End Function

    '判断登录用户是否具有"委托外加工产成品入库"的权限
    Public Shared Function IsCanProductLyCount(ByVal LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As System.Data.SqlClient.SqlConnection)
        Dim Re_Boo As Boolean = False
        Dim meClassRef As Meclass.MeClass = meClassObj
        Try
            ' Same pattern as above, with the permission key "ProductOutLyCount".
            If LoginInformation.Impower("ProductOutLyCount") Then
                Re_Boo = True
                Exit Try
            Else
                Re_Boo = False
            End If
        Catch ex As Exception
            Re_Boo = False
            meClassRef.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return Re_Boo
    End Function

End Class
