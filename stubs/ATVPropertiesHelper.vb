' Stand-in for the outside library ATVPropertiesHelper (properties-package access and property
' curve helpers); written from this project's callers.

Namespace ATVPropertiesHelper

    ' Access to properties-package files; one is created for each application.
    Public Class AspenProperties

        ' True when the properties object (file) contains a component of the given type,
        ' for example "ASSAY".
        Public Function FileHasComponentType(ByVal aspenProp As Object, ByVal componentType As String) As Boolean
            Return False
        End Function

    End Class

    ' Fetches physical property curves into an application's arrays. Before GetProperties the
    ' caller names, per stream index (1, 2), the temperature array, the temperature range option
    ' scalar, the comma-separated property arrays and the overwrite flag scalar.
    Public Class PropertiesHelper

        ' State of an properties-package file; 0 means no problem.
        Public Enum APropFileStatus
            apFileValid = 0
            apFileInvalid = 1
            apFileHasAssay = 2
        End Enum

        ' Kind of a grid variable, compared with a scalar's Category.
        Public Enum GridType
            InputData = 0
            OutputData = 1
            ParameterData = 2
        End Enum

        Private Const MaxIndex As Integer = 20
        Private ReadOnly mTemperature(MaxIndex) As String
        Private ReadOnly mTemperatureRangeOption(MaxIndex) As String
        Private ReadOnly mVariables(MaxIndex) As String
        Private ReadOnly mOverwriteProperties(MaxIndex) As String

        Public Property Temperature(ByVal index As Integer) As String
            Get
                Return mTemperature(index)
            End Get
            Set(ByVal value As String)
                mTemperature(index) = value
            End Set
        End Property

        Public Property TemperatureRangeOption(ByVal index As Integer) As String
            Get
                Return mTemperatureRangeOption(index)
            End Get
            Set(ByVal value As String)
                mTemperatureRangeOption(index) = value
            End Set
        End Property

        Public Property Variables(ByVal index As Integer) As String
            Get
                Return mVariables(index)
            End Get
            Set(ByVal value As String)
                mVariables(index) = value
            End Set
        End Property

        Public Property OverwriteProperties(ByVal index As Integer) As String
            Get
                Return mOverwriteProperties(index)
            End Get
            Set(ByVal value As String)
                mOverwriteProperties(index) = value
            End Set
        End Property

        ' Fetches the properties for the application; stream 0 means every stream. True on success.
        ' The stand-in has no property databank: the curves are the ones the case holds (given by
        ' the user), so it checks that each named temperature and property curve is in the case.
        Public Function GetProperties(ByVal app As ATVInterfacesVB.IATVApp, ByVal stream As Integer) As Boolean
            For index As Integer = If(stream = 0, 1, stream) To If(stream = 0, MaxIndex, stream)
                If String.IsNullOrEmpty(mTemperature(index)) Then Continue For
                For Each name As String In (mTemperature(index) & "," & mVariables(index)).Split(","c)
                    If name <> "" AndAlso app.Arrays(name) Is Nothing Then Return False
                Next
            Next
            Return True
        End Function

        ' Reads the component list of an properties-package file into the application.
        Public Sub GetAspenCompFromFile(ByRef app As ATVInterfacesVB.IATVApp, ByRef fileName As String, ByRef stream As Short)
        End Sub

        ' Asks the user how to go on with a bad properties file; resolveBad comes back True when
        ' the file names should be validated again.
        Public Sub ResolveBadAspenPropertiesFile(ByRef app As ATVInterfacesVB.IATVApp, ByRef resolveBad As Boolean, ByVal status As APropFileStatus)
        End Sub

        ' Checks imported curve sets for swapped liquid phases and swaps them back.
        Public Sub CheckForSwappedProperties(ByVal lastSet As Short, ByVal stream As Short, ByVal setsPerStream As Integer, ByVal sizePerSet As Integer,
                                             ByVal propCount As Short, ByRef swapCount As Short,
                                             ByVal liquidDensity As ATVInterfacesVB.IATVArray, ByVal liquidMolecularWeight As ATVInterfacesVB.IATVArray,
                                             ByVal liquidSpecificHeat As ATVInterfacesVB.IATVArray, ByVal liquidSurfaceTension As ATVInterfacesVB.IATVArray,
                                             ByVal liquidThermalConductivity As ATVInterfacesVB.IATVArray, ByVal liquidViscosity As ATVInterfacesVB.IATVArray,
                                             ByVal liquid2MassFraction As ATVInterfacesVB.IATVArray, ByVal liquid2Density As ATVInterfacesVB.IATVArray,
                                             ByVal liquid2MolecularWeight As ATVInterfacesVB.IATVArray, ByVal liquid2SpecificHeat As ATVInterfacesVB.IATVArray,
                                             ByVal liquid2SurfaceTension As ATVInterfacesVB.IATVArray, ByVal liquid2ThermalConductivity As ATVInterfacesVB.IATVArray,
                                             ByVal liquid2Viscosity As ATVInterfacesVB.IATVArray, ByVal vaporMassFraction As ATVInterfacesVB.IATVArray,
                                             ByVal liquidComposition As Object(), ByVal liquid2Composition As Object())
        End Sub

        ' Corrects bubble and dew point property values that came in swapped.
        Public Sub CorrectBubDewProperties(ByVal lastSet As Short, ByVal stream As Short, ByVal propCount As Short,
                                           ByVal temperature As ATVInterfacesVB.IATVArray, ByVal vaporMassFraction As ATVInterfacesVB.IATVArray,
                                           ByVal liquidDensity As ATVInterfacesVB.IATVArray, ByVal vaporDensity As ATVInterfacesVB.IATVArray,
                                           ByVal liquidThermalConductivity As ATVInterfacesVB.IATVArray, ByVal vaporThermalConductivity As ATVInterfacesVB.IATVArray,
                                           ByVal liquidSurfaceTension As ATVInterfacesVB.IATVArray, ByVal vaporViscosity As ATVInterfacesVB.IATVArray,
                                           ByVal liquidViscosity As ATVInterfacesVB.IATVArray, ByVal liquidSpecificHeat As ATVInterfacesVB.IATVArray,
                                           ByVal vaporSpecificHeat As ATVInterfacesVB.IATVArray)
        End Sub

    End Class

End Namespace
