''' <summary>
''' Narrows a list query to what the login may see: for each of three rights the login lacks, a
''' condition on the operator or shipping-department column is appended, with single quotes in the
''' names doubled.
''' </summary>
Public Class Share

    Public Shared Function SqlAddListImpowerWhere(ByVal LoginInformation As Meclass.Share.Login, ByVal sql As String) As String
        Dim s As String = sql

        If LoginInformation.Impower("ListMyselfToBill") Then


        Else
            ' The test finds "WHERE" anywhere in the text, so the first condition appended opens
            ' with " where " and each later one joins with " and ".
            If s.ToUpper.Contains("WHERE") Then
                s = s & " and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            Else
                s = s & " where 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'"
            End If

        End If


        If LoginInformation.Impower("ListMyBMToBill") Then


        Else

            If s.ToUpper.Contains("WHERE") Then
                ' Hides rows from the login's own department that another operator entered; rows
                ' from other departments still pass.
                s = s & " and ( not (发货部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            Else
                s = s & " where ( not (发货部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'and 操作员<>'" & LoginInformation.UserName.Trim.Replace("'", "''") & "'))"
            End If
        End If

        If LoginInformation.Impower("ListOtherBMToBill") Then

        Else

            If s.ToUpper.Contains("WHERE") Then

                ' Without this right, only rows from the login's department remain.
                s = s & " and 发货部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"

            Else
                s = s & " where 发货部门='" & LoginInformation.BmName.Trim.Replace("'", "''") & "'"

            End If
        End If
        ' With all three rights, the query comes back unchanged.
        Return s

    End Function
End Class
