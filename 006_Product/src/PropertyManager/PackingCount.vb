Imports Meclass.MeClass
Imports Meclass.Share
Imports System.Data.SqlClient

Namespace PropertyManager
    ''' <summary>
    ''' Wraps one product's per-unit packing record and a stored quantity, and turns them into
    ''' quantity-scaled totals for net weight, gross weight, cubage and each dimension. It also
    ''' gives a length×width×height text and a pack count. No total is stored. Each Sum property
    ''' reads the record and StorageCount again on every access, so changing the count changes every
    ''' later total. The login, MeClass object and connection are kept only so Show can pass them,
    ''' with this object, to the packing dialog.
    ''' </summary>
    Public Class PackingCount
        Dim myLogin As Login
        Dim mycls As Meclass.MeClass
        ''' <summary>
        ''' Only handed on to the dialog in Show; nothing here runs a query on it.
        ''' </summary>
        Dim objcnn As SqlConnection
        Dim PackStr As PackingProperty
        ''' <summary>
        ''' Backs StorageCount; seeded from the constructor's StorageNumber and changed only through
        ''' that property's setter.
        ''' </summary>
        Dim NumberValue As Double
        Public Sub New(ByRef LoginInformation As Login, _
                       ByVal StorageNumber As Double, _
                       ByVal PackingPropertyStr As PackingProperty, _
                       ByRef meClassObj As Meclass.MeClass, _
                       ByRef c As SqlConnection)
            myLogin = LoginInformation
            NumberValue = StorageNumber
            PackStr = PackingPropertyStr
            mycls = meClassObj
            objcnn = c
        End Sub

        ReadOnly Property ProductNo() As String
            Get
                ' Trimmed on every read; a ProductNo of Nothing throws NullReferenceException
                ' here.
                Return PackStr.ProductNo.Trim
            End Get
        End Property

        ''' <summary>
        ''' Totals are not cached, so setting this changes every Sum value on its next read.
        ''' </summary>
        Property StorageCount() As Double
            Get
                ' A stored -0.0 also compares equal to 0, so it comes back as plain 0; every other
                ' value, negatives included, is returned unchanged.
                If NumberValue = 0 Then Return 0
                Return NumberValue
            End Get
            Set(ByVal Value As Double)
                ' Not checked, so a negative count makes every total negative and a count of 0
                ' makes every total 0.
                NumberValue = Value
            End Set
        End Property

        ReadOnly Property SumSuttle() As PackingProperty.NumberUnit
            Get
                Dim a As PackingProperty.NumberUnit
                ' Each total is the per-unit value times StorageCount, keeping the per-unit unit:
                ' 2.5 kg × 40 gives 100 kg. The length, width and height totals below scale the
                ' same way.
                a.Number = PackStr.Suttle.Number * Me.StorageCount
                a.UnitNo = PackStr.Suttle.UnitNo.Trim
                a.UnitName = PackStr.Suttle.UnitName.Trim
                Return a
            End Get
        End Property
        ReadOnly Property SumGrossWeight() As PackingProperty.NumberUnit
            Get
                Dim a As PackingProperty.NumberUnit
                a.Number = PackStr.GrossWeight.Number * Me.StorageCount
                a.UnitNo = PackStr.GrossWeight.UnitNo.Trim
                a.UnitName = PackStr.GrossWeight.UnitName.Trim
                Return a
            End Get
        End Property
        ''' <summary>
        ''' Volume scales linearly with the count, not cubed: 0.02 m³ per unit × 40 gives 0.8 m³.
        ''' </summary>
        ReadOnly Property SumCubage() As PackingProperty.NumberUnit
            Get
                Dim a As PackingProperty.NumberUnit
                a.Number = PackStr.Cubage.Number * Me.StorageCount
                a.UnitNo = PackStr.Cubage.UnitNo.Trim
                a.UnitName = PackStr.Cubage.UnitName.Trim
                Return a
            End Get
        End Property

        ReadOnly Property SumLong() As PackingProperty.NumberUnit
            Get
                Dim a As PackingProperty.NumberUnit
                a.Number = PackStr.L.Number * Me.StorageCount
                a.UnitNo = PackStr.L.UnitNo.Trim
                a.UnitName = PackStr.L.UnitName.Trim
                Return a
            End Get
        End Property
        ReadOnly Property SumWide() As PackingProperty.NumberUnit
            Get
                Dim a As PackingProperty.NumberUnit
                a.Number = PackStr.W.Number * Me.StorageCount
                a.UnitNo = PackStr.W.UnitNo.Trim
                a.UnitName = PackStr.W.UnitName.Trim
                Return a
            End Get
        End Property
        ReadOnly Property SumHigh() As PackingProperty.NumberUnit
            Get
                Dim a As PackingProperty.NumberUnit
                a.Number = PackStr.H.Number * Me.StorageCount
                a.UnitNo = PackStr.H.UnitNo.Trim
                a.UnitName = PackStr.H.UnitName.Trim
                Return a
            End Get
        End Property
        ''' <summary>
        ''' Each dimension is scaled by the count on its own, so 10cm × 20cm × 5cm with a count of 3
        ''' reads "30cm×60cm×15cm". It uses UnitName, not UnitNo, and Double.ToString in the current
        ''' culture.
        ''' </summary>
        ReadOnly Property SumLWH() As String
            Get
                Dim re As String = String.Empty
                ' Any failure while building, such as a Nothing unit name reaching Trim, yields an
                ' empty string, so callers get "" instead of an exception.
                Try
                    '长×宽×高
                    re = String.Concat( _
                     New String() {SumLong.Number.ToString.Trim, _
                     SumLong.UnitName.Trim, _
                     "×", _
                     SumWide.Number.ToString.Trim, _
                     SumWide.UnitName.Trim, _
                     "×", _
                     SumHigh.Number.ToString.Trim, _
                     SumHigh.UnitName.Trim} _
                     )
                Catch ex As Exception
                    re = String.Empty
                End Try
                Return re
            End Get
        End Property

        ReadOnly Property SumPackCount() As PackingProperty.NumberUnit
            Get
                Dim a As PackingProperty.NumberUnit
                ' Floating-point division, not rounded up: 250 items at 12 per pack gives 20.83. A
                ' pack size of 0 gives Infinity (or NaN when the count is also 0), not an
                ' exception.
                a.Number = Me.StorageCount / PackStr.CountOfPack.Number
                ' Pack unit values are passed through as stored, without the Trim the other totals
                ' apply.
                a.UnitNo = PackStr.PackUnitNo
                a.UnitName = PackStr.PackUnitDwName
                Return a
            End Get
        End Property
        ReadOnly Property Note() As String
            Get
                Return PackStr.Note.Trim
            End Get
        End Property

        Sub Show(ByVal ProductName As String)
            Try
                ' Passing Me lets the dialog read the totals from this object.
                Using frmPack As New ShowPackInformation(myLogin, ProductName, Me, mycls, objcnn)
                    ' The dialog is modal, so Show returns only after it closes, and Using
                    ' disposes the form at that point.
                    frmPack.ShowDialog()
                End Using
            Catch ex As Exception
                ' Any exception from building or showing the dialog stops here: the user sees the
                ' message, it is written to the error log, and the caller never receives it.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, "提示窗口")
                mycls.ErrWriteToFile(ex.Message, ex.StackTrace)
            End Try
        End Sub

    End Class
End Namespace
