' Reads, saves and deletes a product's base properties in b_ProductProperty and its packing
' properties in b_ProductPackingProperty, each keyed by product number. Both structures follow one
' pattern: the constructor stores the login, the helper object and a SqlConnection. Save runs the
' shared Delete and then an insert inside one transaction, so saving replaces any existing row.
' Read loads the first matching row into the structure's own fields, and Refresh rereads by the
' current ProductNo. Each method opens the connection when it is Closed and leaves it open for the
' caller to close.
Imports System.Data.SqlClient

Namespace PropertyManager

    ''' <summary>
    ''' Holds one product's base properties. As a value type it is copied on assignment, connection
    ''' reference included, and Read fills only the instance it is called on.
    ''' </summary>
    Public Structure ProductProperty
        Public ProductNo As String
        Public Color As String
        Public ProducingArea As String
        Public Spec As String
        Public StorageUpper As Double
        Public StorageLow As Double
        Public Shape As String
        Public PeriodOfValidity As String
        Public Note As String

        ''' <summary>
        ''' These are set only by the constructor. A structure made without it leaves them Nothing,
        ''' and every instance method depends on Objcnn and mycls.
        ''' </summary>
        Dim myLogin As Meclass.Share.Login
        Dim mycls As Meclass.MeClass
        Dim Objcnn As SqlConnection

        Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)

            myLogin = LoginInformation
            mycls = meClassObj
            Objcnn = c

        End Sub

        ''' <summary>
        ''' Removes every b_ProductProperty row for the trimmed product number. When tran is given,
        ''' the command joins that transaction, which lets Save treat the delete and insert as one
        ''' unit. Deleting zero rows still returns True.
        ''' </summary>
        Public Shared Function Delete(ByVal ProductNoStr As String, ByRef LoginInformation As Meclass.Share.Login, _
                                     ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection, Optional ByVal tran As SqlTransaction = Nothing) As Boolean

            Dim s As SqlDataAdapter
            Dim sqlDelete As String

            Delete = False

            Try

                ' Only a Closed connection is given the helper's connection string and opened. An
                ' already open connection, such as the one Save passes with its transaction, is
                ' used as it is.
                If c.State = ConnectionState.Closed Then
                    c.ConnectionString = meClassObj.SqlCnnTxt
                    c.Open()
                End If

                sqlDelete = "delete from dbo.b_ProductProperty where ProductNo=@ProductNo"

                s = New SqlDataAdapter
                s.DeleteCommand = New SqlCommand(sqlDelete, c, tran)
                s.DeleteCommand.Parameters.AddWithValue("@ProductNo", ProductNoStr.Trim)
                ' The adapter only holds the command. ExecuteNonQuery runs it directly, and the
                ' affected-row count is discarded.
                s.DeleteCommand.ExecuteNonQuery()

                Return True

            Catch ex As Exception
                ' On failure the method shows a message box, writes the error log through the
                ' helper and returns False, so callers see only the Boolean.
                Delete = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        End Function

        '保存产品属性
        Public Function Save() As Boolean

            ' Every string field must be non-Nothing before Save, because each one is trimmed for
            ' its parameter. A Nothing field throws, and the Catch turns that into a rollback and
            ' a False result.
            Dim s As SqlDataAdapter
            Dim sqlInsert As String
            Dim tran As SqlTransaction = Nothing


            Try

                If Objcnn.State = ConnectionState.Closed Then
                    Objcnn.ConnectionString = mycls.SqlCnnTxt
                    Objcnn.Open()
                End If

                ' The transaction makes delete-then-insert atomic: if the insert fails, the old
                ' row survives and the product is not left without one.
                tran = Objcnn.BeginTransaction()
                ' Delete catches its own exceptions, shows its message and returns False. Save
                ' then rolls back without a further message and returns False.
                If Delete(ProductNo.Trim, myLogin, mycls, Objcnn, tran) Then

                    ' RowGuid comes from newId() on the server, so each save gives the row a new
                    ' value.
                    sqlInsert = "insert into dbo.b_ProductProperty " & _
                    "(ProductNo,Color,ProducingArea,Spec,StorageUpper,StorageLow,Shape,PeriodOfValidity,Note,RowGuid) " & _
                    "values(@ProductNo,@Color,@ProducingArea,@Spec,@StorageUpper,@StorageLow,@Shape,@PeriodOfValidity,@Note,newId())"

                    s = New SqlDataAdapter
                    s.InsertCommand = New SqlCommand(sqlInsert, Objcnn, tran)
                    s.InsertCommand.Parameters.AddWithValue("@ProductNo", ProductNo.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@Color", Color.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@ProducingArea", ProducingArea.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@Spec", Spec.Trim)
                    ' The storage limits are passed as Double with no range check. Nothing here
                    ' requires StorageLow to be below StorageUpper.
                    s.InsertCommand.Parameters.AddWithValue("@StorageUpper", StorageUpper)
                    s.InsertCommand.Parameters.AddWithValue("@StorageLow", StorageLow)
                    s.InsertCommand.Parameters.AddWithValue("@Shape", Shape.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@PeriodOfValidity", PeriodOfValidity.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@Note", Note.Trim)
                    s.InsertCommand.ExecuteNonQuery()
                    tran.Commit()

                    Return True
                Else
                    ' Nothing has been written yet, but the rollback ends the pending transaction
                    ' so the connection can accept commands without one.
                    tran.Rollback()
                    Return False
                End If

            Catch ex As Exception
                Save = False
                ' A SqlTransaction's Connection becomes Nothing after Commit or Rollback. This
                ' check therefore rolls back only a pending transaction, and it skips the rollback
                ' when BeginTransaction failed and tran stayed Nothing.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                mycls.MsgboxShow("产品属性保存出错，可能要保存的数据不完整。", ex.Message, "提示窗口", MessageBoxIcon.Hand, True)
            End Try

        End Function

        ''' <summary>
        ''' Clears the whole b_ProductProperty table with no filter and no transaction. It returns
        ''' True whether or not any rows existed.
        ''' </summary>
        Public Shared Function DeleteAllProperty(ByRef LoginInformation As Meclass.Share.Login, _
                             ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean

            Dim s As SqlDataAdapter
            Dim sqlDelete As String

            DeleteAllProperty = False

            Try

                If c.State = ConnectionState.Closed Then
                    c.ConnectionString = meClassObj.SqlCnnTxt
                    c.Open()
                End If

                sqlDelete = "delete from dbo.b_ProductProperty"

                s = New SqlDataAdapter
                s.DeleteCommand = New SqlCommand(sqlDelete, c)
                s.DeleteCommand.ExecuteNonQuery()

                Return True

            Catch ex As Exception
                DeleteAllProperty = False
                meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
            End Try

        End Function

        Public Function Read(ByVal ProductNoStr As String) As Boolean

            ' Looks up the trimmed product number and copies only the first returned row into this
            ' instance. When no row matches, it returns False and leaves the fields unchanged.
            Dim s As SqlDataAdapter
            Dim sqlSelect As String
            Dim dt As DataTable

            Try

                If Objcnn.State = ConnectionState.Closed Then
                    Objcnn.ConnectionString = mycls.SqlCnnTxt
                    Objcnn.Open()
                End If

                dt = New DataTable
                sqlSelect = "select ProductNo,Color,ProducingArea,Spec,StorageUpper,StorageLow,Shape,PeriodOfValidity,Note,RowGuid " & _
                            "from  dbo.b_ProductProperty " & _
                            "where ProductNo=@ProductNo"

                s = New SqlDataAdapter
                s.SelectCommand = New SqlCommand(sqlSelect, Objcnn)
                s.SelectCommand.Parameters.AddWithValue("@ProductNo", ProductNoStr.Trim)
                s.Fill(dt)

                If dt.Rows.Count > 0 Then
                    ' ToString on a NULL text column gives an empty string, so missing text loads
                    ' as "" rather than Nothing.
                    Me.ProductNo = dt.Rows(0).Item("ProductNo").ToString.Trim
                    Me.Color = dt.Rows(0).Item("Color").ToString.Trim
                    Me.ProducingArea = dt.Rows(0).Item("ProducingArea").ToString.Trim
                    Me.Spec = dt.Rows(0).Item("Spec").ToString.Trim
                    ' CDbl throws on a NULL storage value, and the Catch then returns False.
                    ' Fields assigned before the failure keep their new values, so a failed Read
                    ' can leave the structure half updated.
                    Me.StorageUpper = CDbl(dt.Rows(0).Item("StorageUpper"))
                    Me.StorageLow = CDbl(dt.Rows(0).Item("StorageLow"))
                    Me.Shape = dt.Rows(0).Item("Shape").ToString.Trim
                    Me.PeriodOfValidity = dt.Rows(0).Item("PeriodOfValidity").ToString.Trim
                    Me.Note = dt.Rows(0).Item("Note").ToString.Trim
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                Read = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        End Function

        ''' <summary>
        ''' Rereads with the current ProductNo and ignores Read's result, so a product with no row
        ''' keeps its in-memory values. This Try catches a Nothing ProductNo, which fails in Trim
        ''' before Read runs.
        ''' </summary>
        Public Sub Refresh()
            Try
                Read(Me.ProductNo.Trim)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        End Sub

    End Structure

    ''' <summary>
    ''' Holds one product's packing data. Each measured quantity is a NumberUnit pairing a value
    ''' with a unit number and a display name.
    ''' </summary>
    Public Structure PackingProperty

        ''' <summary>
        ''' Number is the stored quantity and UnitNo is the unit key written to the table. UnitName
        ''' is a display value that Read looks up and Save never writes.
        ''' </summary>
        Structure NumberUnit
            Public Number As Double
            Public UnitName As String
            Public UnitNo As String
        End Structure

        Public Suttle As NumberUnit
        Public GrossWeight As NumberUnit
        Public Cubage As NumberUnit
        Public L As NumberUnit
        Public W As NumberUnit
        Public H As NumberUnit
        Public Note As String
        Public CountOfPack As NumberUnit
        ''' <summary>
        ''' PackUnitNo is saved as PackUnitDwNo, while PackUnitDwName is only loaded by Read.
        ''' </summary>
        Public PackUnitNo As String
        Public PackUnitDwName As String
        Public ProductNo As String

        ''' <summary>
        ''' Unlike in ProductProperty, these fields are public, so callers can replace the
        ''' connection or helper after construction.
        ''' </summary>
        Public mycls As Meclass.MeClass
        Public myLogin As Meclass.Share.Login
        Public objcnn As SqlConnection

        Public Sub New(ByRef LoginInformation As Meclass.Share.Login, ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection)

            myLogin = LoginInformation
            mycls = meClassObj
            objcnn = c

        End Sub


        ''' <summary>
        ''' Follows the same contract as ProductProperty.Delete, for b_ProductPackingProperty. It
        ''' uses the trimmed product number and an optional transaction to join, returns True even
        ''' when no row was removed, and returns False after a message and a log entry on failure.
        ''' </summary>
        Public Shared Function Delete(ByVal ProductNoStr As String, ByRef LoginInformation As Meclass.Share.Login, _
                            ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection, Optional ByVal tran As SqlTransaction = Nothing) As Boolean
            Dim s As SqlDataAdapter
            Dim sqlDelete As String

            Delete = False

            Try

                If c.State = ConnectionState.Closed Then
                    c.ConnectionString = meClassObj.SqlCnnTxt
                    c.Open()
                End If

                sqlDelete = "delete from b_ProductPackingProperty where ProductNo=@ProductNo"
                s = New SqlDataAdapter
                s.DeleteCommand = New SqlCommand(sqlDelete, c, tran)
                s.DeleteCommand.Parameters.AddWithValue("@ProductNo", ProductNoStr.Trim)
                s.DeleteCommand.ExecuteNonQuery()

                Return True

            Catch ex As Exception
                Delete = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        End Function
        '保存产品包装属性
        Public Function Save() As Boolean

            ' ProductNo, Note, PackUnitNo and the UnitNo of Suttle, GrossWeight, Cubage, L, W and
            ' H must be non-Nothing, because each is trimmed. CountOfPack contributes only its
            ' Number; its unit fields are not written.
            Dim s As SqlDataAdapter
            Dim sqlInsert As String
            Dim tran As SqlTransaction = Nothing


            Try

                If objcnn.State = ConnectionState.Closed Then
                    objcnn.ConnectionString = mycls.SqlCnnTxt
                    objcnn.Open()
                End If

                tran = objcnn.BeginTransaction()
                ' The delete and the insert share the transaction, so the packing row is either
                ' replaced as a whole or left as it was.
                If Delete(Me.ProductNo.Trim, myLogin, mycls, objcnn, tran) Then

                    sqlInsert = "insert into b_ProductPackingProperty " & _
                    "(ProductNo,Suttle,SuttleDwNo,GrossWeight,GrossWeightDwNo," & _
                    "Cubage,CubageDwNo,L,LDwNo,W,WDwNo,H,HDwNo,Note,CountOfPack" & _
                    ",PackUnitDwNo,RowGuid) " & _
                    "values (@ProductNo,@Suttle,@SuttleDwNo,@GrossWeight,@GrossWeightDwNo," & _
                    "@Cubage,@CubageDwNo,@L,@LDwNo,@W,@WDwNo,@H,@HDwNo,@Note,@CountOfPack," & _
                    "@PackUnitDwNo,newId())"

                    s = New SqlDataAdapter
                    s.InsertCommand = New SqlCommand(sqlInsert, objcnn, tran)
                    s.InsertCommand.Parameters.AddWithValue("@ProductNo", Me.ProductNo.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@Suttle", Me.Suttle.Number)
                    s.InsertCommand.Parameters.AddWithValue("@SuttleDwNo", Me.Suttle.UnitNo.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@GrossWeight", Me.GrossWeight.Number)
                    s.InsertCommand.Parameters.AddWithValue("@GrossWeightDwNo", Me.GrossWeight.UnitNo.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@Cubage", Me.Cubage.Number)
                    s.InsertCommand.Parameters.AddWithValue("@CubageDwNo", Me.Cubage.UnitNo.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@L", Me.L.Number)
                    s.InsertCommand.Parameters.AddWithValue("@LDwNo", Me.L.UnitNo.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@W", Me.W.Number)
                    s.InsertCommand.Parameters.AddWithValue("@WDwNo", Me.W.UnitNo.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@H", Me.H.Number)
                    s.InsertCommand.Parameters.AddWithValue("@HDwNo", Me.H.UnitNo.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@Note", Me.Note.Trim)
                    s.InsertCommand.Parameters.AddWithValue("@CountOfPack", Me.CountOfPack.Number)
                    s.InsertCommand.Parameters.AddWithValue("@PackUnitDwNo", Me.PackUnitNo.Trim)
                    s.InsertCommand.ExecuteNonQuery()
                    tran.Commit()

                    Return True
                Else
                    tran.Rollback()
                    Return False
                End If

            Catch ex As Exception
                Save = False
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                mycls.MsgboxShow("产品包装属性保存出错，可能要保存的数据不完整。", ex.Message, "提示窗口", MessageBoxIcon.Hand, True)
            End Try

        End Function

        ''' <summary>
        ''' Empties b_ProductPackingProperty entirely, outside any transaction, and returns True
        ''' even when the table was already empty.
        ''' </summary>
        Public Shared Function DeleteAllPackingproperty(ByRef loginInformation As Meclass.Share.Login, _
                            ByRef meClassObj As Meclass.MeClass, ByRef c As SqlConnection) As Boolean

            Dim s As SqlDataAdapter
            Dim sqlDelete As String

            DeleteAllPackingproperty = False

            Try

                If c.State = ConnectionState.Closed Then
                    c.ConnectionString = meClassObj.SqlCnnTxt
                    c.Open()
                End If

                sqlDelete = " delete from b_ProductPackingProperty"
                s = New SqlDataAdapter
                s.DeleteCommand = New SqlCommand(sqlDelete, c)
                s.DeleteCommand.ExecuteNonQuery()

                Return True

            Catch ex As Exception
                DeleteAllPackingproperty = False
                meClassObj.ErrWriteToFile(ex.Message, ex.StackTrace)
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")

            End Try

        End Function

        Public Function Read(ByVal ProductNoStr As String) As Boolean

            ' Loads the first packing row for the trimmed product number. When none exists, it
            ' returns False with the fields untouched.
            Dim s As SqlDataAdapter
            Dim sqlSelect As String
            Dim dt As DataTable

            Try

                If objcnn.State = ConnectionState.Closed Then
                    objcnn.ConnectionString = mycls.SqlCnnTxt
                    objcnn.Open()
                End If

                dt = New DataTable

                ' Each unit column joins its own alias of b_dw to fetch a display name. The LEFT
                ' OUTER JOINs keep the packing row when a unit number has no match; that name then
                ' comes back NULL and loads as an empty string.
                sqlSelect = "SELECT b_ProductPackingProperty.ProductNo, " & _
                            "b_ProductPackingProperty.Suttle, b_ProductPackingProperty.SuttleDwNo, " & _
                            "b_dw_1.dwName AS SuttleDwName, b_ProductPackingProperty.GrossWeight, " & _
                            "b_ProductPackingProperty.GrossWeightDwNo, " & _
                            "b_dw_2.dwName AS GrossWeightDwName, b_ProductPackingProperty.Cubage, " & _
                            "b_ProductPackingProperty.CubageDwNo, b_dw_3.dwName AS CubageDwName, " & _
                            "b_ProductPackingProperty.L, b_ProductPackingProperty.LDwNo, " & _
                            "b_dw_4.dwName AS LDwName, b_ProductPackingProperty.W, " & _
                            "b_ProductPackingProperty.WDwNo,b_dw_5.dwName AS WDwName, " & _
                            "b_ProductPackingProperty.H, b_ProductPackingProperty.HDwNo, " & _
                            "b_dw_6.dwName AS HDwName,  b_ProductPackingProperty.Note, " & _
                            "b_ProductPackingProperty.CountOfPack, b_ProductPackingProperty.PackUnitDwNo,  " & _
                            "b_dw.dwName AS PackUnitDwName, b_ProductPackingProperty.RowGuid " & _
                            "FROM b_ProductPackingProperty " & _
                            "LEFT OUTER JOIN b_dw ON b_ProductPackingProperty.PackUnitDwNo = b_dw.dwNO " & _
                            "LEFT OUTER JOIN b_dw AS b_dw_6 ON b_ProductPackingProperty.HDwNo = b_dw_6.dwNO " & _
                            "LEFT OUTER JOIN b_dw AS b_dw_5 ON b_ProductPackingProperty.WDwNo = b_dw_5.dwNO " & _
                            "LEFT OUTER JOIN b_dw AS b_dw_4 ON b_ProductPackingProperty.LDwNo = b_dw_4.dwNO " & _
                            "LEFT OUTER JOIN b_dw AS b_dw_3 ON b_ProductPackingProperty.CubageDwNo = b_dw_3.dwNO " & _
                            "LEFT OUTER JOIN b_dw AS b_dw_2 ON b_ProductPackingProperty.GrossWeightDwNo = b_dw_2.dwNO " & _
                            "LEFT OUTER JOIN b_dw AS b_dw_1 ON b_ProductPackingProperty.SuttleDwNo = b_dw_1.dwNO " & _
                            "WHERE (b_ProductPackingProperty.ProductNo = @ProductNo)"

                s = New SqlDataAdapter
                s.SelectCommand = New SqlCommand(sqlSelect, objcnn)
                s.SelectCommand.Parameters.AddWithValue("@ProductNo", ProductNoStr.Trim)
                s.Fill(dt)

                If dt.Rows.Count > 0 Then
                    Me.ProductNo = dt.Rows(0).Item("ProductNo").ToString.Trim
                    ' A NULL in any numeric column makes CDbl throw, which ends in False with the
                    ' fields set so far already changed.
                    Me.Suttle.Number = CDbl(dt.Rows(0).Item("Suttle"))
                    Me.Suttle.UnitNo = dt.Rows(0).Item("SuttleDwNo").ToString.Trim
                    Me.Suttle.UnitName = dt.Rows(0).Item("SuttleDwName").ToString.Trim

                    Me.GrossWeight.Number = CDbl(dt.Rows(0).Item("GrossWeight"))
                    Me.GrossWeight.UnitNo = dt.Rows(0).Item("GrossWeightDwNo").ToString.Trim
                    Me.GrossWeight.UnitName = dt.Rows(0).Item("GrossWeightDwName").ToString.Trim

                    Me.Cubage.Number = CDbl(dt.Rows(0).Item("Cubage"))
                    Me.Cubage.UnitNo = dt.Rows(0).Item("CubageDwNo").ToString.Trim
                    Me.Cubage.UnitName = dt.Rows(0).Item("CubageDwName").ToString.Trim

                    Me.L.Number = CDbl(dt.Rows(0).Item("L"))
                    Me.L.UnitNo = dt.Rows(0).Item("LDwNo").ToString.Trim
                    Me.L.UnitName = dt.Rows(0).Item("LDwName").ToString.Trim

                    ' The lower-case column names still match, because DataTable column lookup
                    ' falls back to a case-insensitive match when only one column fits.
                    Me.W.Number = CDbl(dt.Rows(0).Item("w"))
                    Me.W.UnitNo = dt.Rows(0).Item("wDwNo").ToString.Trim
                    Me.W.UnitName = dt.Rows(0).Item("wDwName").ToString.Trim

                    Me.H.Number = CDbl(dt.Rows(0).Item("h"))
                    Me.H.UnitNo = dt.Rows(0).Item("hDwNo").ToString.Trim
                    Me.H.UnitName = dt.Rows(0).Item("hDwName").ToString.Trim

                    Me.Note = dt.Rows(0).Item("Note").ToString.Trim
                    Me.CountOfPack.Number = CDbl(dt.Rows(0).Item("CountOfPack"))
                    ' CountOfPack's unit is not taken from the selected row. Its number comes from
                    ' Share.GetUnitNo for this product, and its name comes from
                    ' Meclass.Share.Unit.GetUnitName for that number, both over the same
                    ' connection.
                    Me.CountOfPack.UnitNo = Share.GetUnitNo(ProductNoStr.Trim, mycls, objcnn).Trim
                    Me.CountOfPack.UnitName = Meclass.Share.Unit.GetUnitName(Me.CountOfPack.UnitNo.Trim, mycls, objcnn)
                    ' The pack unit fields are filled from PackUnitDwNo and the joined
                    ' PackUnitDwName, separately from CountOfPack's unit.
                    Me.PackUnitNo = dt.Rows(0).Item("PackUnitDwNo").ToString.Trim
                    Me.PackUnitDwName = dt.Rows(0).Item("PackUnitDwName").ToString.Trim
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                Read = False
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        End Function

        ''' <summary>
        ''' Rereads by the current ProductNo and discards Read's result, since Read reports its own
        ''' errors. This Try catches a Nothing ProductNo failing in Trim.
        ''' </summary>
        Public Sub Refresh()
            Try
                Read(Me.ProductNo.Trim)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try

        End Sub

    End Structure

End Namespace
