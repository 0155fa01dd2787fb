''' <summary>Writes an amount in Chinese capital numerals, as printed on bills.</summary>
Public Class MoneyConver
    Private Const Digits As String = "零壹贰叁肆伍陆柒捌玖"
    Private Shared ReadOnly Units() As String = {"", "拾", "佰", "仟"}
    Private Shared ReadOnly Groups() As String = {"", "万", "亿", "万亿"}

    ''' <summary>For example 1234.5 gives 壹仟贰佰叁拾肆元伍角整 and 100.07 gives 壹佰元零柒分.</summary>
    Public Shared Function Conver(ByVal amount As Double) As String
        ' Works in whole fen (hundredths of a yuan) on the absolute value, rounded half away from
        ' zero, so 1234.5 gives fen 123450, yuan 1234, jiao 5, f 0; the sign is added back at the
        ' end.
        Dim fen As Long = CLng(Math.Round(Math.Abs(amount) * 100, MidpointRounding.AwayFromZero))
        Dim yuan As Long = fen \ 100
        Dim jiao As Integer = CInt((fen \ 10) Mod 10)
        Dim f As Integer = CInt(fen Mod 10)
        Dim s As String = ""
        If yuan > 0 Then
            Dim parts As New List(Of Integer)
            Do While yuan > 0
                ' Splits the yuan into 4-digit groups, lowest first, so 100000001 gives parts {1,
                ' 0, 1}, read back from the highest group with Groups(g) as each group's suffix.
                parts.Add(CInt(yuan Mod 10000))
                yuan \= 10000
            Loop
            Dim pendingZero As Boolean = False
            For g As Integer = parts.Count - 1 To 0 Step -1
                Dim part As Integer = parts(g)
                If part = 0 Then
                    pendingZero = True
                    Continue For
                End If
                ' A 零 is written only after a higher group, when a zero group was skipped or this
                ' group has fewer than four digits; 100000001 traces to 壹亿, then the skipped 0
                ' group, then 零壹, giving 壹亿零壹元.
                If s <> "" AndAlso (pendingZero OrElse part < 1000) Then s &= "零"
                Dim z As Boolean = False
                For i As Integer = 3 To 0 Step -1
                    Dim d As Integer = (part \ CInt(10 ^ i)) Mod 10
                    If d = 0 Then
                        ' A zero marks a 零 only when a higher digit of this group is nonzero, so
                        ' leading zeros add nothing; 1005 gives 壹仟零伍, and 1200 gives 壹仟贰佰 because
                        ' no digit follows the zeros.
                        z = part >= CInt(10 ^ (i + 1))
                    Else
                        If z Then s &= "零"
                        z = False
                        s &= Digits(d) & Units(i)
                    End If
                Next
                s &= Groups(g)
                pendingZero = False
            Next
            s &= "元"
        End If
        If jiao = 0 AndAlso f = 0 Then
            ' An amount that rounds to 0 fen reads 零元整.
            If s = "" Then s = "零元"
            s &= "整"
        Else
            If jiao > 0 Then
                s &= Digits(jiao) & "角"
            ElseIf s <> "" Then
                ' With yuan and fen but no jiao, a 零 joins them, so 100.07 gives 壹佰元零柒分.
                s &= "零"
            End If
            If f > 0 Then s &= Digits(f) & "分" Else s &= "整"
        End If
        If amount < 0 Then s = "负" & s
        Return s
    End Function
End Class
