' Stores a unit-of-measure table in a two-dimensional object array set through Coef. Row 1 holds
' unit names, row 2 holds multipliers, and the later rows hold either an offset and a decimal
' count or only a decimal count. The class converts values between units, trims them to each
' unit's decimals, and maps unit names to column indexes. Whether row 3 is an offset depends on
' whether the array's first upper bound is 4. Coef and Count must be set before any method runs,
' and Count limits the name searches.
Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.ProgId("ATVDataServer.ATVUOMCls")> <System.Runtime.InteropServices.Guid("EE916357-94F2-11D2-89F9-00E029078590")> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> <System.Runtime.InteropServices.ComDefaultInterface(GetType(ATVInterfacesVB.IATVUOMCls))> Public Class ATVUOMCls
    Implements ATVInterfacesVB.IATVUOMCls
    'local variable to hold unit conversion data
    Private mvarCoef(,) As Object
    'local variable to hold property count
    Private mvarCount As Integer
    'local variable to hold property default UOM
    Private ReadOnly mDefault(9) As Short
    ''' <summary>
    ''' An index outside 0 to 9 reads or writes slot 0 instead of raising an error.
    ''' </summary>
    Public Property DefaultUOM(Optional ByVal indx As Short = 0) As Short Implements ATVInterfacesVB.IATVUOMCls.DefaultUOM
        Get
            If indx < 0 Or indx > 9 Then
                DefaultUOM = mDefault(0)
            Else
                DefaultUOM = mDefault(indx)
            End If
        End Get
        Set(ByVal Value As Short)
            If indx < 0 Or indx > 9 Then
                mDefault(0) = Value
            Else
                mDefault(indx) = Value
            End If
        End Set
    End Property

    Public Property Count() As Integer
        Get
            Count = mvarCount
        End Get
        Set(ByVal Value As Integer)
            mvarCount = Value
        End Set
    End Property

    Public Property Coef() As Object
        Get
            Coef = mvarCoef
        End Get
        Set(ByVal Value As Object)
            mvarCoef = Value
        End Set
    End Property

    Public Function ConvertUnit(ByVal Dat As Double, ByVal oldunit As Short, ByVal newunit As Short) As Double Implements ATVInterfacesVB.IATVUOMCls.ConvertUnit
        'format from PDB = Dat = (coefm*c+coefb-coefd)/coefc
        Dim coefa As Object
        Dim coefb As Double
        Dim tmp As Double

        ' An upper bound of 4 means row 3 holds an offset. The value goes into the common base as
        ' a*Dat+b and comes out as (tmp-b)/a using the target column. For example, a=2, b=1, Dat=3
        ' gives 7, and with a=4, b=3 the result is (7-3)/4=1.
        If UBound(mvarCoef, 1) = 4 Then
            coefa = mvarCoef(2, oldunit)
            coefb = CType(mvarCoef(3, oldunit), Double)
            tmp = (CDbl(CStr(coefa)) * CDbl(CStr(Dat))) + CDbl(CStr(coefb))
            coefa = mvarCoef(2, newunit)
            coefb = mvarCoef(3, newunit)
            ConvertUnit = (CDbl(CStr(tmp)) - CDbl(CStr(coefb))) / CDbl(CStr(coefa))
        Else
            coefa = mvarCoef(2, oldunit)
            tmp = CDbl(coefa * Dat)
            coefa = mvarCoef(2, newunit)
            ConvertUnit = tmp / coefa
        End If
    End Function

    Public Function Trim_Renamed(ByVal Dat As Double, ByVal unit As Short, Optional ByVal trailingZeroes As Boolean = False) As String
        Dim coef As Object
        Dim ua As Double, ub As Double, uc As Integer
        ' This uses the same layout test as ConvertUnit, so the decimal count comes from row 4
        ' when offsets exist and from row 3 otherwise.
        If UBound(mvarCoef, 1) = 4 Then
            coef = mvarCoef(4, unit)
        Else
            coef = mvarCoef(3, unit)
        End If
        If trailingZeroes = True Then
            Trim_Renamed = TrimDecimalKeepTrailingZeroes(Dat, coef)
        Else
            Trim_Renamed = TrimDecimal(Dat, coef)
        End If
    End Function

    Public Function GetUom(ByVal indx As Short) As String Implements ATVInterfacesVB.IATVUOMCls.GetUom
        ' This raises an error if the name cell is not a String, unlike GetUomString, which
        ' catches errors.
        GetUom = DirectCast(mvarCoef(1, indx), String)
    End Function

    Public Function GetUomString(ByVal Key As Object) As String Implements ATVInterfacesVB.IATVUOMCls.GetUomString
        Dim str2 As String
        Dim indx As Short
        Try
            GetUomString = ""
            ' A numeric key is used directly as a column. Any other key is matched
            ' case-insensitively, and the stored spelling is returned. Any exception leaves the
            ' empty result.
            If IsNumeric(Key) Then
                GetUomString = CStr(mvarCoef(1, CInt(Key)))
            Else
                For indx = 0 To mvarCount - 1
                    str2 = DirectCast(mvarCoef(1, indx), String)
                    If (String.Equals(str2, CStr(Key), StringComparison.OrdinalIgnoreCase)) Then
                        GetUomString = str2
                        Exit For
                    End If
                Next indx
            End If
        Catch
        End Try
    End Function

    Public Function GetUOMIndex(ByVal szUom As String) As Short Implements ATVInterfacesVB.IATVUOMCls.GetUOMIndex
        Dim indx As Short
        Dim str1 As String
        For indx = 0 To mvarCount - 1
            str1 = DirectCast(mvarCoef(1, indx), String)
            If (String.Equals(str1, szUom, StringComparison.OrdinalIgnoreCase)) Then
                Return indx
            End If
        Next indx
        ' An unknown name returns 0, which cannot be told apart from a match on the first unit.
        Return 0
    End Function

    Public Function TrimForMessage(ByVal Dat As Double, ByVal unit As Short) As String
        Dim coef As Object
        Dim ua As Double, ub As Double, uc As Integer
        If UBound(mvarCoef, 1) = 4 Then
            coef = mvarCoef(4, unit)
        Else
            coef = mvarCoef(3, unit)
        End If
        Dim val As Double = CDbl(TrimDecimal(Dat, coef))
        ' When trimming turns a nonzero value into 0, scientific notation keeps it visible. For
        ' example, 0.0004 with coef 2 formats with "E2" as 4.00E-004.
        If (((val = 0.0#) And (Math.Abs(val - Dat) > 0.00000000000000000001))) Then
            Return Dat.ToString("E" + coef.ToString)
        Else
            ' The Double is converted to the String return type implicitly, which Option Strict
            ' Off allows.
            Return val
        End If
    End Function
End Class
