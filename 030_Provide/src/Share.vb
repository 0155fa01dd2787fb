''' <summary>
''' Supplier lookups on b_Provide.
''' </summary>
Public Class Share

    ''' <summary>
    ''' One supplier. Made with a number, it reads that supplier and isOk tells whether it exists.
    ''' Made without one, it stays empty (ProvideName Nothing) until ProvideManager fills it with the
    ''' choice.
    ''' </summary>
    Public Class ProvideSet
        Private objcnn As SqlConnection
        Private mycls As Meclass.MeClass
        Private isFound As Boolean = False

        Public ProvideNo As String
        Public ProvideName As String
        Public LinkMan As String
        Public Tel1 As String
        Public Fax1 As String

        Public Sub New(ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
            mycls = meClassObj
            objcnn = c
        End Sub

        Public Sub New(ByVal No As String, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)
            mycls = meClassObj
            objcnn = c
            Read(No)
        End Sub

        Public ReadOnly Property isOk() As Boolean
            Get
                Return isFound
            End Get
        End Property

        ''' <summary>Reads the supplier; an unknown number leaves the fields as they were.</summary>
        Friend Sub Read(ByVal No As String)
            isFound = False
            Try
                If objcnn.State = ConnectionState.Closed Then
                    objcnn.ConnectionString = mycls.SqlCnnTxt
                    objcnn.Open()
                End If
                Dim adp As New SqlDataAdapter("select No,Name,LinkMan,Tel1,Fax1 from b_Provide where No=@No", objcnn)
                adp.SelectCommand.Parameters.AddWithValue("@No", If(No, "").Trim)
                Dim dt As New DataTable
                adp.Fill(dt)
                If dt.Rows.Count > 0 Then
                    ProvideNo = dt.Rows(0)("No").ToString.Trim
                    ProvideName = dt.Rows(0)("Name").ToString.Trim
                    LinkMan = dt.Rows(0)("LinkMan").ToString.Trim
                    Tel1 = dt.Rows(0)("Tel1").ToString.Trim
                    Fax1 = dt.Rows(0)("Fax1").ToString.Trim
                    isFound = True
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End Sub
    End Class
End Class
