''' <summary>
''' Client lookups on b_Client: the client record of a number and the client's rebate rate.
''' </summary>
Public Class Share

    ''' <summary>
    ''' The rebate rate of a client, the factor a bill total is multiplied by (0.9 takes 10% off).
    ''' A client without a rate, or an unknown number, gives 1, which leaves the total as it is.
    ''' </summary>
    Public Shared Function GetRebateFromClientNo(ByVal ClientNo As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Double
        Dim rate As Double = 1
        Try
            If c.State = ConnectionState.Closed Then
                c.ConnectionString = meClassObj.SqlCnnTxt
                c.Open()
            End If
            Dim adp As New SqlDataAdapter("select Rebate from b_Client where ClientNo=@ClientNo", c)
            adp.SelectCommand.Parameters.AddWithValue("@ClientNo", ClientNo.Trim)
            Dim dt As New DataTable
            adp.Fill(dt)
            If dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("Rebate")) Then rate = CDbl(dt.Rows(0)("Rebate"))
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
        End Try
        Return rate
    End Function

    ''' <summary>
    ''' One client. Made with a number, it reads that client and isOK tells whether it exists. Made
    ''' without one, it stays empty (ClientNo Nothing) until ClientManager fills it with the choice.
    ''' </summary>
    Public Class ClientSet
        Private objcnn As SqlConnection
        Private mycls As Meclass.MeClass
        Private isFound As Boolean = False

        Public ClientNo As String
        Public ClientName As String
        Public LinkManName As String
        Public Tel1 As String
        Public Fax1 As String
        Public Address As String

        Public Sub New(ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
            mycls = meClassObj
            objcnn = c
        End Sub

        Public Sub New(ByVal No As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
            mycls = meClassObj
            objcnn = c
            Read(No)
        End Sub

        Public ReadOnly Property isOK() As Boolean
            Get
                Return isFound
            End Get
        End Property

        ''' <summary>Reads the client; an unknown number leaves the fields as they were.</summary>
        Friend Sub Read(ByVal No As String)
            isFound = False
            Try
                If objcnn.State = ConnectionState.Closed Then
                    objcnn.ConnectionString = mycls.SqlCnnTxt
                    objcnn.Open()
                End If
                Dim adp As New SqlDataAdapter("select ClientNo,ClientName,LinkMan,Tel1,Fax1,Address from b_Client where ClientNo=@ClientNo", objcnn)
                adp.SelectCommand.Parameters.AddWithValue("@ClientNo", If(No, "").Trim)
                Dim dt As New DataTable
                adp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    ClientNo = dt.Rows(0)("ClientNo").ToString.Trim
                    ClientName = dt.Rows(0)("ClientName").ToString.Trim
                    LinkManName = dt.Rows(0)("LinkMan").ToString.Trim
                    Tel1 = dt.Rows(0)("Tel1").ToString.Trim
                    Fax1 = dt.Rows(0)("Fax1").ToString.Trim
                    Address = dt.Rows(0)("Address").ToString.Trim
                    isFound = True
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End Sub
    End Class
End Class
