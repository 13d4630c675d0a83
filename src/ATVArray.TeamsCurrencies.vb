' Adds to ATVArray a private check of whether a unit-of-measure string exactly matches one of a
' fixed list of twelve currency labels.
Imports ATVInterfacesVB
Imports AtvVCDll.AtvWinHandler
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports AtvVCRuntimes
Imports AtvVCRuntimes.VCEdit


Partial Public Class ATVArray
    Implements ATVINTERFACESLib.ATVPersistence


#Region " VC Members "
#End Region


#Region " IATVArray Members "

#End Region

#Region " Private methods: Other "

    Private Function CheckTeamsUOM(ByVal VName As String, ByVal XmlUOM As String) As Boolean
        Dim Currencies As New List(Of String)(New String() {"Dollar(US)", "Yen(Japan)", "HKD(Hong Kong)", "RMB(China)", "Pound(UK)", "Rupee(India)", "Dollar(Canada)", "Real(Brazil)", "Bolivar(Venezuela)", "Euro(EU)", "Peso(Mexico)", "Franc(Swiss)"})

        ' List.Contains uses ordinary String equality, so the match is exact and case-sensitive:
        ' "Euro(EU)" returns True, but "euro(EU)" or "Euro(EU) " returns False.
        If Currencies.Contains(XmlUOM) Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region
End Class
