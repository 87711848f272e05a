Namespace Global.cls共通

    ''' <summary>
    ''' 端数処理（SYSTM.HASU の区分  0:四捨五入 1:五捨六入 2:切り上げ 3:切り捨て）
    ''' </summary>
    Friend Module mod端数処理
        ''' <summary>
        ''' Works on the absolute value scaled by 10^intKeta, so every mode treats negative amounts
        ''' the same as positive ones. The sign is put back at the end. Example: -2.345 with intKeta
        ''' 2 and mode 3 gives 234.5, which truncates to 234 and returns -2.34.
        ''' </summary>
        Friend Function fnc端数処理(ByVal decValue As Decimal, ByVal intKeta As Integer, ByVal intHasu As Integer) As Decimal
            Dim decScale As Decimal = CDec(10 ^ intKeta)
            Dim decAbs As Decimal = Math.Abs(decValue) * decScale
            Select Case intHasu
                Case 1
                    ' Rounds up only when the fraction is strictly above 0.5. So 2.5 gives 2 and
                    ' 2.6 gives 3.
                    decAbs = If(decAbs - Decimal.Truncate(decAbs) > 0.5D, Decimal.Truncate(decAbs) + 1, Decimal.Truncate(decAbs))
                Case 2
                    decAbs = Decimal.Ceiling(decAbs)
                Case 3
                    decAbs = Decimal.Truncate(decAbs)
                Case Else
                    ' Mode 0 and any unlisted value land here and round halves away from zero.
                    decAbs = Math.Round(decAbs, 0, MidpointRounding.AwayFromZero)
            End Select
            ' A zero input has sign 0 and returns 0.
            Return Math.Sign(decValue) * decAbs / decScale
        End Function
    End Module

    ''' <summary>
    ''' 消費税計算（税率は％  10 = 10％）
    ''' </summary>
    Public Class mclsTAX
        Public mdecTAXInData As Decimal         '税込額
        Public mdecTAXOutData As Decimal        '税抜額
        Public mintInType As Integer            '端数処理区分
        Public mintInKeta As Integer            '小数桁数
        Public mintTAX As Decimal               '税率

        Public Function GetPriceWithTax(ByVal decKin As Decimal, ByVal decRitu As Decimal, ByVal intKeta As Integer, ByVal intHasu As Integer) As Decimal
            ' Example: 1000 at rate 10 with intKeta 0 gives 1100.
            Return fnc端数処理(decKin * (100 + decRitu) / 100, intKeta, intHasu)
        End Function

        Public Function GetPriceWithoutTax(ByVal decKin As Decimal, ByVal decRitu As Decimal, ByVal intKeta As Integer, ByVal intHasu As Integer) As Decimal
            ' Example: 1000 at rate 8 gives 925.925…, which becomes 925 under mode 3.
            Return fnc端数処理(decKin * 100 / (100 + decRitu), intKeta, intHasu)
        End Function

        ''' <summary>税抜額 → 税込額</summary>
        Public Sub subTAXIN()
            ' The rate, digit count and mode fields must be set before either conversion is
            ' called.
            mdecTAXInData = GetPriceWithTax(mdecTAXOutData, mintTAX, mintInKeta, mintInType)
        End Sub

        ''' <summary>税込額 → 税抜額</summary>
        Public Sub subTAXOut()
            mdecTAXOutData = GetPriceWithoutTax(mdecTAXInData, mintTAX, mintInKeta, mintInType)
        End Sub
    End Class

    ''' <summary>
    ''' 丸め処理（mintInType  1:切捨て 2:そのまま 3:切り上げ 4:四捨五入、その他はそのまま）
    ''' </summary>
    Public Class mcls4Out5in
        Public mdecInData As Decimal
        Public mintInType As Integer
        Public mintInKETA As Integer
        Public mdecOutData As Decimal

        Public Sub sub4Out5In()
            ' Maps this class's codes onto fnc端数処理 modes: 1 becomes 3, 3 becomes 2, and 4 becomes
            ' 0. Code 2 and any other value copy the input unchanged.
            Select Case mintInType
                Case 1
                    mdecOutData = fnc端数処理(mdecInData, mintInKETA, 3)
                Case 3
                    mdecOutData = fnc端数処理(mdecInData, mintInKETA, 2)
                Case 4
                    mdecOutData = fnc端数処理(mdecInData, mintInKETA, 0)
                Case Else
                    mdecOutData = mdecInData
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' JANコード管理：12桁のコードにチェックデジットを付ける
    ''' </summary>
    Public Class mClsＪＡＮ管理
        Public mlngInJAN As Long
        Public mlngOutJAN As Long

        Public Function fncＪＡＮ_Chk_Add() As Boolean
            ' Accepts at most 12 digits. On rejection mlngOutJAN keeps its previous value.
            If mlngInJAN < 0 OrElse mlngInJAN > 999999999999L Then Return False
            Dim intSum As Integer = 0
            Dim lngCode As Long = mlngInJAN
            For intPos As Integer = 1 To 12
                ' Digits are read from the right, and odd positions weigh 3. Example: 123456789012
                ' sums to 92.
                intSum += CInt(lngCode Mod 10) * If(intPos Mod 2 = 1, 3, 1)
                lngCode \= 10
            Next
            ' The outer Mod 10 turns a sum ending in 0 into check digit 0 rather than 10. For 92
            ' the digit is 8, giving 1234567890128.
            mlngOutJAN = mlngInJAN * 10 + (10 - intSum Mod 10) Mod 10
            Return True
        End Function
    End Class

End Namespace
