' Holds one named variable of an application and keeps its value twice: as the display string in
' the selected unit (mInp) and as a string in the unit the unit object reports as DefaultUOM(9)
' (mInpPureSI). Setters store one copy through SetInternalValue or SetInternalValuePureSI and,
' while mConvert is True, derive the other copy through the unit object from the application's
' service. Setters that already hold both copies clear mConvert around the second store, so the
' derived copy does not overwrite the precise one. Once SetArray binds the scalar to an array
' element, most getters read that element and many setters push changes into it. A stored change
' can recompute completion status, recolour attached controls, notify datasheet nodes and rewrite
' bound spreadsheet cells, and the scalar saves and loads itself as a small XML element with
' value, unit and source.
Option Strict Off
Option Explicit On

Imports ATVDataServer.modCommon
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports BelneLia.EDR.Components.Configuration
Imports BelneLia.EDR.Resources
Imports System.IO
Imports System.Text
Imports System.Xml
Imports ATVInterfacesVB
Imports DatabaseManager

<Serializable(), ProgId("ATVDataServer.ATVScalar"), _
    Guid("EE91634C-94F2-11D2-89F9-00E029078590"), _
    ComDefaultInterface(GetType(ATVInterfacesVB.IATVScalar)), ClassInterface(ClassInterfaceType.None)> _
Public Class ATVScalar
    Implements ATVINTERFACESLib.ATVPersistence
    Implements ATVInterfacesVB.IATVScalar


    Dim mUom As String 'basic unit of measurement like F, psf, gal/min...

    Dim mVType As String 'Var type as defined in Enumeration.txt and StructureDef.txt


    Dim mVName As String 'Variable name as defined in Property and structure files (Property_fields.txt,...)



    Dim mRequired As Boolean 'Required flag as defined in DataSheet.
    Dim mCategory As AtvDataType 'Variable type (adList,adBool,adPQ,adVocabulary,adMessage)
    Dim mEnabled As Boolean
    ''' <summary>
    ''' Display value as a string in mUom; szInp and Inp read it only when the scalar is not bound
    ''' to an array element.
    ''' </summary>
    Dim mInp As String
    ''' <summary>
    ''' Element of mArray this scalar stands for; getters treat a value above 0 as bound to that
    ''' element, while 0 keeps the scalar's own fields.
    ''' </summary>
    Dim mElement As Short
    ''' <summary>
    ''' Last computed completion status, compared by CheckStatus and the Status setter to detect a
    ''' change before anything is notified.
    ''' </summary>
    Dim mStatus As Short
    Dim mText As String 'Actual text to be displayed in the User Control for adList properties
    <NonSerialized()> Dim mApp As ATVApp
    ''' <summary>
    ''' Array this scalar is an element of, set by SetArray; Nothing for a standalone scalar.
    ''' </summary>
    Dim mArray As ATVArray
    ''' <summary>
    ''' Attached controls, created on first AddControl and dropped by RemoveControl once empty, so
    ''' Nothing means no control is attached.
    ''' </summary>
    <NonSerialized()> Dim mControl As CControls
    Dim mHelpID As Short
    Dim mNodeIndex As Short
    Dim mNodeIndex1 As Short
    'Keeps reference to Excel cells
    <NonSerialized()> Dim mExcelCells As clsExcelCells
    ''' <summary>
    ''' Second collection of bound cells, keyed by a sheet id followed by column and row, and
    ''' written through DisplayExcelGear or DisplayExcel.
    ''' </summary>
    <NonSerialized()> Dim mExcelGearCells As clsExcelCells
    ''' <summary>
    ''' Zero-based storage behind the one-based Param property; it holds one slot from construction
    ''' on.
    ''' </summary>
    Dim mParam() As Integer
    ''' <summary>
    ''' Same value as mInp but in the DefaultUOM(9) unit; kept equal to mInp when the value is empty
    ''' or the variable type has no unit object.
    ''' </summary>
    Dim mInpPureSI As String
    ''' <summary>
    ''' Shared by every instance: GetVariableType fills it once from the first application that
    ''' asks, and every later lookup in any scalar reuses that table.
    ''' </summary>
    Private Shared mDataTable As DataTable
    ''' <summary>
    ''' While True, SetInternalValue and SetInternalValuePureSI derive the other copy of the value;
    ''' setters set it False while they store both copies themselves and set it back afterwards.
    ''' </summary>
    Dim mConvert As Boolean
    ''' <summary>
    ''' Starting value of the scalar; the value setters compare against it to decide whether a new
    ''' value counts as a default or as user input.
    ''' </summary>
    Dim m_InitialValue As String
    Dim m_Type As String
    ''' <summary>
    ''' Starts at -1, so the first assignment of any other engine status is seen as a change and
    ''' applied.
    ''' </summary>
    Dim m_EngineStatus As ATVInterfacesVB.ATVEngineStatus
    Dim m_Error As Boolean
    Dim m_Warning As Boolean
    Dim m_Alias As String
    Dim m_Plot As Boolean
    ''' <summary>
    ''' Optional callback consulted by IsComplete; a non-null result replaces the result of
    ''' GetFieldStatus, a null result leaves it.
    ''' </summary>
    Public CheckCompletenessAction As Func(Of Boolean?)

    ''' <summary>
    ''' Reads the first parameter slot, which Param(1) also addresses.
    ''' </summary>
    Public ReadOnly Property GvalUom() As Integer
        Get
            Return mParam(0)
        End Get
    End Property

    ''' <summary>
    ''' Returns the attached control collection; assignment only shows an error message and stores
    ''' nothing, since controls are attached through AddControl and RemoveControl.
    ''' </summary>
    Public Property Control() As Object
        Get
            Control = mControl
        End Get
        Set(ByVal Value As Object)
            MsgBox("Internal error: ATVScalar Control Property shouldn't be used", MsgBoxStyle.Critical, "Aspen EDR")
        End Set
    End Property

    'Parent Application. It will be set during the ATVApp.AddScalar method
    Public Property App() As ATVInterfacesVB.IATVApp Implements ATVInterfacesVB.IATVScalar.App
        Get
            App = mApp
        End Get
        Set(ByVal Value As ATVInterfacesVB.IATVApp)
            mApp = Value
        End Set
    End Property

    Public ReadOnly Property Parent() As Object
        Get
            Return mApp
        End Get
    End Property

    ''' <summary>
    ''' Loads the application's main form, then counts the scalar complete when GetFieldStatus gives
    ''' 1. GetFieldStatus runs without updating mStatus. Example: a required, enabled, empty scalar
    ''' gives 0 and therefore False, unless CheckCompletenessAction returns True.
    ''' </summary>
    Public ReadOnly Property IsComplete() As Boolean
        Get
            mApp.LoadMDIForm()
            Dim complete As Boolean
            If GetFieldStatus(False) = 1 Then
                complete = True
            Else
                complete = False
            End If
            If CheckCompletenessAction IsNot Nothing Then
                Dim result As Boolean? = CheckCompletenessAction.Invoke()
                If result.HasValue Then complete = result.Value
            End If
            Return complete
        End Get
    End Property

    Public ReadOnly Property PQOrListType() As String
        Get
            Return mVType
        End Get
    End Property

    ''' <summary>
    ''' One-based view over mParam. Reading past the end returns 0 instead of failing. Writing grows
    ''' the array with ReDim Preserve when needed: with one slot, Param(3) = 7 redims to indexes 0
    ''' to 2, stores 7 in mParam(2) and keeps mParam(0).
    ''' </summary>
    Public Property Param(Optional ByVal Index As Short = 1) As Integer
        Get
            If UBound(mParam, 1) < Index - 1 Then
                Return 0
            Else
                Return mParam(Index - 1)
            End If
        End Get
        Set(ByVal Value As Integer)
            If UBound(mParam, 1) < Index Then
                ReDim Preserve mParam(Index - 1)
            End If
            mParam(Index - 1) = Value
        End Set
    End Property

    Public Property HelpID() As Short
        Get
            ' A bound array's help id wins for every element; the setter still only changes the
            ' local value.
            If Not mArray Is Nothing Then
                Return mArray.HelpID
            Else
                Return mHelpID
            End If
        End Get
        Set(ByVal Value As Short)
            mHelpID = Value
        End Set
    End Property

    Public Property NodeIndex() As Short Implements IATVScalar.NodeIndex
        Get
            Return mNodeIndex
        End Get
        Set(ByVal Value As Short)
            ' The first non-zero assignment lands in mNodeIndex and every later one overwrites
            ' mNodeIndex1. Setting 4 then 9 gives 4 and 9; a third assignment of 12 replaces the
            ' 9. Status changes notify both nodes.
            If mNodeIndex = 0 Then
                mNodeIndex = Value
            Else
                mNodeIndex1 = Value
            End If
        End Set
    End Property

    Private Property InpPureSI() As Object
        Get
            ' GetData turns the stored SI string into a value of the scalar's category; this
            ' getter reads mInpPureSI directly, even when the scalar is bound to an array.
            InpPureSI = GetData(mInpPureSI, mCategory)
        End Get
        Set(ByVal Value As Object)
            ' Assignment goes through szInpPureSI, so it marks the application dirty and, while
            ' mConvert is True, also rewrites the display copy.
            szInpPureSI = GetStringData(Value, mCategory)
        End Set
    End Property

    Public Property ValuePureSI() As Object Implements ATVInterfacesVB.IATVScalar.ValuePureSI
        Get
            ValuePureSI = InpPureSI()
        End Get
        Set(ByVal Value As Object)
            ' Stores the SI value first, then converts it from DefaultUOM(9) into the current mUom
            ' for display; Null, empty strings and variable types without a unit object are copied
            ' to the display side unconverted.
            InpPureSI = Value ' save the value in the pure SI storage
            ' Storing the display value below goes through SetInternalValue. With mConvert still
            ' True, that call would recompute mInpPureSI from the display string and overwrite
            ' the SI value that was just stored.
            mConvert = False ' Temporarily disable the conversion mechanism
            Dim atvService As IATVService, usUOM As ATVUOMCls
            atvService = mApp.ATVService ' Create ATVService interface
            If VarType(Value) = VariantType.Null Then ' Special handle of Variant Null
                Inp = Value
            Else

                usUOM = CType(atvService.GetUom(mVType), ATVUOMCls)
                If usUOM Is Nothing Or (TypeOf Value Is String AndAlso String.IsNullOrEmpty(Value)) Then
                    Inp = Value ' if the vartype is not defined as an UOM, do not attempt conversion
                    mConvert = True
                    ' This early exit has to restore mConvert itself, since the line that
                    ' re-enables it at the end is skipped.
                    Exit Property
                End If
                With usUOM
                    ' Converts from the just-stored SI copy rather than from Value, so the display
                    ' side is derived from exactly what InpPureSI now holds.
                    Inp = .ConvertUnit(CDouble(InpPureSI), .DefaultUOM(9), .GetUOMIndex(mUom)) ' convert the value
                End With
                usUOM = Nothing
            End If
            mConvert = True ' Enable conversion
        End Set
    End Property


    'Vartype as defined in the Property files
    Public Property VType() As String Implements ATVInterfacesVB.IATVScalar.VType
        Get
            VType = mVType
        End Get
        Set(ByVal Value As String)
            mVType = Value
        End Set
    End Property


    Public Property Category() As Short Implements ATVInterfacesVB.IATVScalar.Category
        Get
            Category = mCategory
        End Get
        Set(ByVal Value As Short)
            mCategory = Value
        End Set
    End Property

    'Required Flag as defined in the Datasheet Control File (datasheet_...)
    Public Property Required() As Boolean Implements ATVInterfacesVB.IATVScalar.Required
        Get
            ' For a bound element the array's per-element flag is reported; the setter below
            ' changes only the scalar's own flag.
            If Not mArray Is Nothing And mElement > 0 Then
                Required = mArray.RequiredElement(mElement)
            Else
                Required = mRequired
            End If


        End Get
        Set(ByVal Value As Boolean)
            ' Unchanged values return early. GetFieldStatus runs with UpdateStatus defaulting to
            ' False, so its only lasting effect is filling mText for list scalars. Controls are
            ' reset to colour 1, and CheckStatus then recolours only when the recomputed status
            ' differs from mStatus or the source is default.
            If mRequired = Value Then Exit Property
            mRequired = Value
            If Value = True Then Call GetFieldStatus()
            If mApp Is Nothing Then Exit Property
            If Not mControl Is Nothing Then Call mControl.ChangeColor(1)
            Call CheckStatus()
        End Set
    End Property



    'UOM is the Unit Of Measurement displayed on screen (acUomSelected in ACCESS TOR 'UOM...' )
    Public WriteOnly Property Uom0() As String Implements ATVInterfacesVB.IATVScalar.Uom0
        Set(ByVal Value As String)
            ' Sets the unit without converting any stored value and without marking the
            ' application dirty: the display number is kept and is now read in the new unit, while
            ' mInpPureSI stays as it was. The array, controls and bound cells are told of the new
            ' unit.
            mUom = Value
            If Not mArray Is Nothing Then mArray.Uom0 = Value
            If Not mControl Is Nothing Then mControl.Uom = mUom
            RefreshExcel()
            RefreshExcelGear()
        End Set
    End Property

    'UOM is the Unit Of Measurement displayed on screen (acUomSelected in ACCESS TOR 'UOM...' )
    Public Property Uom() As String Implements ATVInterfacesVB.IATVScalar.Uom
        Get
            ' A bound scalar reports the array's unit, which can differ from its own mUom.
            If Not mArray Is Nothing Then
                Uom = mArray.Uom
            Else
                Uom = mUom
            End If
        End Get
        Set(ByVal Value As String)
            ' Compared ignoring case, so 'ft' to 'FT' counts as no change. Unlike ConvertUom, this
            ' setter keeps the displayed number and recomputes the SI copy from it in the new
            ' unit: a display of 10 moved to another length unit still shows 10, and its SI value
            ' changes.
            If UCase(Value) = UCase(mUom) Then Exit Property
            mUom = Value
            If mApp Is Nothing Then Exit Property
            If mApp.DoCheck = True Then mApp.IsDirty = True 'set application status to dirty
            Dim atvService As IATVService, convUom As ATVUOMCls

            ' GetValidUom falls back to mUom, which already holds Value here, so a string the
            ' service does not recognise is kept as given.
            mUom = GetValidUom(Value)
            atvService = mApp.ATVService ' Create ATVService interface
            If Not mArray Is Nothing Then
                ' When the service has ConvertPQValue set, the array converts its values first,
                ' and Inp below then reads the converted element.
                If atvService.ConvertPQValue Then mArray.ConvertUom(mUom)
                mArray.Uom0 = mUom
            End If
            ' Cleared so that the InpPureSI store below writes only the SI copy and does not
            ' reconvert the display value.
            mConvert = False ' Temporarily disable the auto-conversion mechanism
            convUom = atvService.GetUom(mVType)
            ' An empty display value has no SI copy to recompute; a variable type without unit
            ' object keeps whatever SI copy exists.
            If Not convUom Is Nothing And Not szInp = "" Then 'Don't convert if szInp = ""
                'here is where we set the unit, notice the call to convInpPureSI, if we had done just convInp at this point
                'there would be a loss of precision
                InpPureSI = convUom.ConvertUnit(CDouble(Inp), convUom.GetUOMIndex(mUom), convUom.DefaultUOM(9))
            End If
            mConvert = True ' Enable auto-conversion
            If Not mControl Is Nothing Then mControl.Uom = mUom
            RefreshExcel()
            RefreshExcelGear()
        End Set
    End Property


    Public Property Text() As String Implements ATVInterfacesVB.IATVScalar.Text
        Get
            ' For list scalars an empty cached text is looked up from the list on each read
            ' without being cached; other categories return mText as stored.
            If mCategory <> AtvDataType.adList Then
                Text = mText
            Else
                If mText = "" Then
                    Text = GetListText()
                Else
                    Text = mText
                End If
            End If
        End Get
        Set(ByVal Value As String)
            ' Pushes the text into the bound array element and, for list scalars only, into the
            ' attached controls.
            If Not (mArray Is Nothing) Then
                mArray.Text(mElement) = Value
            End If
            If Not mControl Is Nothing And mCategory = AtvDataType.adList Then
                mControl.Text = Value
            End If
            mText = Value
        End Set
    End Property

    'Name of the Variable as defined in the Datasheet Control Files (datasheet_...)
    '    and as the real VBA name of an object as the Tube.ID or Tubesheet.GrossOD
    Public Property VName() As String Implements ATVInterfacesVB.IATVScalar.VName
        Get
            VName = mVName
        End Get
        Set(ByVal Value As String)
            mVName = Value
        End Set
    End Property


    'Name of the Variable as defined in the Datasheet Control Files
    Public ReadOnly Property Name() As String Implements IATVScalar.Name
        Get
            Name = Me.VName
        End Get
    End Property


    Public Property Enabled() As Boolean Implements IATVScalar.Enabled
        Get
            ' The getter reads the bound element's flag when there is one.
            If Not mArray Is Nothing And mElement > 0 Then
                Enabled = mArray.EnabledElement(mElement)
            Else
                Enabled = mEnabled
            End If

        End Get
        Set(ByVal Value As Boolean)
            ' Compares only with the local flag, then writes the bound element's flag or, with
            ' element 0, the whole array's flag. Status is rechecked because a required field that
            ' is disabled counts as complete.
            If mEnabled = Value Then Exit Property
            mEnabled = Value
            If Not mArray Is Nothing Then
                If mElement > 0 Then
                    mArray.EnabledElement(mElement) = Value
                Else
                    mArray.Enabled = Value
                End If

            End If
            If Not mControl Is Nothing Then
                mControl.EnableControl(Value, "", 0)
            End If
            Call Me.CheckStatus()
        End Set
    End Property


    'Source flag (adInputTor,adOutputTor,adDefaultTor,...)
    Dim mSource As ATVInterfacesVB.ATVDataSource
    Public Property Source() As ATVInterfacesVB.ATVDataSource Implements ATVInterfacesVB.IATVScalar.Source
        Get
            ' Reads the bound element's source when there is one.
            If Not mArray Is Nothing And mElement > 0 Then
                Source = mArray.Source(mElement)
            Else
                Source = mSource
            End If

        End Get
        Set(ByVal Value As ATVInterfacesVB.ATVDataSource)
            ' Changes only the scalar's own source, not the array element's, and recolours
            ' controls with the local mStatus when it changes.
            If mSource <> Value Then
                mSource = Value
                If Not mControl Is Nothing Then
                    mControl.ChangeColor(mStatus)
                End If
            End If
        End Set
    End Property

    Public Property InitialValue() As String Implements IATVScalar.InitialValue
        Get
            Return m_InitialValue
        End Get
        Set(ByVal Value As String)
            m_InitialValue = Value
        End Set
    End Property

    Public Property ScalarType() As String
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    Public Property EngineStatus() As ATVInterfacesVB.ATVEngineStatus
        Get
            Return m_EngineStatus
        End Get
        Set(ByVal Value As ATVInterfacesVB.ATVEngineStatus)
            ' Each engine state sets a fixed combination of Enabled, Required, Error_Renamed and
            ' Warning; hidden, read-only and calculated states leave them as they are. Example:
            ' adEngineRequired enables the field and marks it required, which through the Required
            ' setter can turn an empty field's status to 0.
            If m_EngineStatus <> Value Then
                m_EngineStatus = Value
                Select Case m_EngineStatus
                    Case ATVInterfacesVB.ATVEngineStatus.adEngineDisabled
                        Enabled = False
                        Required = False
                        Error_Renamed = False
                        Warning = False
                    Case ATVInterfacesVB.ATVEngineStatus.adEngineOptional
                        Enabled = True
                        Required = False
                        Error_Renamed = False
                        Warning = False
                    Case ATVInterfacesVB.ATVEngineStatus.adEngineError
                        Enabled = True
                        Required = False
                        Error_Renamed = True
                        Warning = False
                    Case ATVInterfacesVB.ATVEngineStatus.adEngineRequired
                        Enabled = True
                        Required = True
                        Error_Renamed = False
                        Warning = False
                    Case ATVInterfacesVB.ATVEngineStatus.adEngineWarning
                        Enabled = True
                        Required = False
                        Error_Renamed = False
                        Warning = True
                    Case ATVInterfacesVB.ATVEngineStatus.adEngineHidden
                    Case ATVInterfacesVB.ATVEngineStatus.adEngineReadOnly
                    Case ATVInterfacesVB.ATVEngineStatus.adEngineCalculated
                End Select
                ' The control receives the flag as read back through Error_Renamed, so for a bound
                ' element it is the element's flag.
                If Not mControl Is Nothing Then mControl.ChangeEngineErrorStatus(Error_Renamed)
            End If
            ' Runs even when the status did not change and needs mApp: a scalar whose source is
            ' imported is disabled in start-up modes 3 and 4.
            Dim atvService As IATVService = mApp.ATVService
            If mSource = ATVInterfacesVB.ATVDataSource.adImportedTor And (atvService.StartUpMode = 3 Or atvService.StartUpMode = 4) Then Enabled = False
        End Set
    End Property

    Public Property Alias_Renamed() As String
        Get
            Return m_Alias
        End Get
        Set(ByVal Value As String)
            m_Alias = Value
        End Set
    End Property

    Public Property Error_Renamed() As Boolean
        Get
            ' Reads the bound element's flag when there is one, but the setter writes only the
            ' local flag; Warning behaves the same way.
            If Not mArray Is Nothing And mElement > 0 Then
                Return mArray.ErrorElement(mElement)
            Else
                Return m_Error
            End If
        End Get
        Set(ByVal Value As Boolean)
            m_Error = Value
        End Set
    End Property

    Public Property Warning() As Boolean
        Get
            If Not mArray Is Nothing And mElement > 0 Then
                Return mArray.WarningElement(mElement)
            Else
                Return m_Warning
            End If
        End Get
        Set(ByVal Value As Boolean)
            m_Warning = Value
        End Set
    End Property

    Public Property Plot() As Boolean
        Get
            Return m_Plot
        End Get
        Set(ByVal Value As Boolean)
            m_Plot = Value
        End Set
    End Property

    Friend ReadOnly Property ExcelGearCells() As clsExcelCells
        Get
            Return mExcelGearCells
        End Get
    End Property

    Friend ReadOnly Property ExcelCells() As clsExcelCells
        Get
            Return mExcelCells
        End Get
    End Property


    'Status of the scalar
    '   -1 = Not defined
    '   0 = Not completed
    '   1 = Completed
    '   2 = Incomplete
    '   3 = No default value
    Public Property Status() As Short
        Get
            ' The getter reads the bound element's status when there is one.
            If Not mArray Is Nothing And mElement > 0 Then
                Status = mArray.StatusElement(mElement)
            Else
                Status = mStatus
            End If
        End Get
        Set(ByVal Value As Short)
            ' Compares against the local mStatus, then mirrors the value into the array, refreshes
            ' control status and colour, and notifies each datasheet node the scalar belongs to.
            If Value = mStatus Then Exit Property
            mStatus = Value
            If Not mArray Is Nothing Then
                mArray.StatusElement(mElement) = Value
            End If
            If Not mControl Is Nothing Then
                mControl.StatusNotify(-1)
                mControl.ChangeColor(mStatus)
            End If
            If mNodeIndex > 0 Then  ' mNodeIndex greater than 0 if part of a datasheet node
                mApp.StatusNotify(CStr(mNodeIndex))
            End If
            If mNodeIndex1 > 0 Then  ' mNodeIndex1 greater than 0 if part of a 2d datasheet node
                mApp.StatusNotify(CStr(mNodeIndex1))
            End If
        End Set
    End Property

    Private Property Inp() As Object
        Get
            ' Typed display value: bound scalars read the array element, others convert mInp with
            ' GetData for the category.
            If Not mArray Is Nothing Then
                Inp = mArray.Values(mElement, "")
            Else
                Inp = GetData(mInp, mCategory)
            End If
        End Get
        Set(ByVal Value As Object)
            ' Every assignment goes through szInp, which stores, mirrors into the array, rechecks
            ' status and refreshes cells and controls.
            szInp = GetStringData(Value, mCategory)
        End Set
    End Property
    Private Property szInpPureSI() As String
        Get
            ' Reads the bound element's SI string when there is one.
            If Not mArray Is Nothing Then
                szInpPureSI = mArray.szValuesPureSI(mElement)
            Else
                szInpPureSI = RTrim(mInpPureSI)
            End If
        End Get
        Set(ByVal Value As String)
            ' Marks the application dirty and stores through SetInternalValuePureSI, which while
            ' mConvert is True also rewrites the display copy.
            If mApp.DoCheck = True Then mApp.IsDirty = True 'set application status to dirty
            SetInternalValuePureSI(Value)
        End Set
    End Property

    Public ReadOnly Property ListValue(Optional ByVal Language As Integer = 1) As ATVInterfacesVB.IATVItem Implements ATVInterfacesVB.IATVScalar.ListValue
        Get
            Dim atvService As IATVService
            Dim iindex As Integer

            ' The SI copy of a list scalar serves as the index into the list for the requested
            ' language; the -30000 not-found index from GetListIndex is mapped to item 0.
            atvService = mApp.ATVService
            iindex = ValuePureSI
            If iindex = -30000 Then iindex = 0
            Return atvService.GetList(mVType, Language, True).Item(iindex)
        End Get
    End Property


    Public Property szValuePureSI() As String Implements ATVInterfacesVB.IATVScalar.szValuePureSI
        Get
            ' Text categories return the stored string; every other non-empty value is normalised
            ' through CDouble and Str, which writes a period as decimal separator and a leading
            ' space for non-negative numbers. With a period as the current decimal separator, a
            ' stored '2.50' comes back as ' 2.5', while '-3' stays '-3'.
            If Not szInpPureSI = "" Then
                Select Case mCategory
                    Case AtvDataType.adString, AtvDataType.adVocab, AtvDataType.adMessage, AtvDataType.adBool
                        szValuePureSI = szInpPureSI
                    Case Else
                        szValuePureSI = Str(CDouble(szInpPureSI))
                End Select
            Else
                szValuePureSI = szInpPureSI
            End If
        End Get
        Set(ByVal Value As String)
            ' Writes mInpPureSI directly, bypassing the dirty flag and list-text refresh of
            ' szInpPureSI, then derives the display copy: empty stays empty, a type without unit
            ' object copies the SI value, otherwise it converts from DefaultUOM(9) to mUom.
            mInpPureSI = Value
            ' Cleared so the szInp stores below keep the SI string just written instead of
            ' rederiving it from the display value.
            mConvert = False ' Temporarily disable the auto-conversion mechanism
            Dim atvService As IATVService, convUom As ATVUOMCls
            atvService = mApp.ATVService 'Create a reference to ATVService
            convUom = CType(atvService.GetUom(mVType), ATVUOMCls)
            If (convUom Is Nothing) Or (Value = "") Then
                If Value = "" Then
                    szInp = Value
                Else
                    szInp = GetStringData(InpPureSI, mCategory)
                End If
            Else
                'here is where we set the unit, notice the call to convInpPureSI, if we had done just convInp at this point
                'there would be a loss of precision
                szInp = GetStringData(convUom.ConvertUnit(CDouble(InpPureSI), convUom.DefaultUOM(9), convUom.GetUOMIndex(mUom)), mCategory)
            End If
            mConvert = True ' Enable the auto-conversion mechanism

        End Set
    End Property


    Private Function GetVariableType() As String
        ' Looks the variable up by Name in a table fetched from the service. Returns the row's
        ' VariableType for PQ or Numeric rows that have one, 'UnitLessSmall' for Numeric rows
        ' without one, and an empty string when no row matches or the category is something else.
        Dim VariableType As String = String.Empty

        Dim atvService As IATVService = CType(App.ATVService, IATVService)

        If mDataTable Is Nothing Then
            ' The application's '_RESULT' table is tried first; if fetching it throws, the table
            ' named after the application alone is used.
            Try
                mDataTable = atvService.GetJaldeVikDataBaseTable(App.Name & "_RESULT")
            Catch ex As Exception
                mDataTable = atvService.GetJaldeVikDataBaseTable(App.Name)
            End Try

        End If
        ' 'Previous' and 'Recent' are removed from the name, so 'PreviousTubeOD' and 'TubeOD' look
        ' up the same row.
        Dim variableName = VName.Replace("Previous", "").Replace("Recent", "")
        ' Single quotes are doubled so a name containing one stays a valid DataTable filter
        ' literal.
        Dim sel() As DataRow = mDataTable.Select("[Name] = '" & variableName.Replace("'", "''") & "'")
        If sel.Length = 0 Then Return VariableType

        Dim Category As String = sel(0)("VariableCategory").ToString().Trim()
        If Not String.IsNullOrEmpty(sel(0)("VariableType").ToString().Trim()) And (Category.Equals("PQ") Or Category.Equals("Numeric")) Then
            VariableType = sel(0)("VariableType").ToString().Trim()
        ElseIf Category.Equals("Numeric") Then
            VariableType = "UnitLessSmall"
        End If
        Return VariableType
    End Function


    Private Function GetDecimalPoint() As Integer
        ' Returns the decimals configured for the current display unit in the unit database: 0
        ' when the variable has no type, -1 when no database file can be found, otherwise the
        ' Decimal column of the matching row.
        Dim VariableType As String = GetVariableType()
        If VariableType = String.Empty Then
            Return 0

        End If

        Dim newDBPath As String = ""

        Dim atvService As IATVService = CType(App.ATVService, IATVService)

        Dim oldFolderPath As String = ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder
        ' When a customised database folder is configured, its UOM.MDF is used; on first use it is
        ' copied there, with its log file, from the DAT\MDF folder under the service path.
        If oldFolderPath <> "" Then
            newDBPath = Path.Combine(oldFolderPath, "UOM.MDF")
            If Not File.Exists(newDBPath) Then
                oldFolderPath = Path.Combine(atvService.GetPath(), "DAT\MDF\UOM.MDF")
                If Not File.Exists(oldFolderPath) Then
                    Return -1
                End If
                File.Copy(oldFolderPath, newDBPath)
                'log file maybe contain necessary info, copy it as well
                Dim oldLogfile As String, newLogFile As String
                oldLogfile = oldFolderPath.Replace(".MDF", "_log.ldf")
                newLogFile = newDBPath.Replace(".MDF", "_log.ldf")
                File.Copy(oldLogfile, newLogFile)
                '2009/8/6, make log file readable
                Dim logFileInfo As New FileInfo(newLogFile)
                If logFileInfo.IsReadOnly Then
                    logFileInfo.IsReadOnly = False
                End If
            End If
        Else
            newDBPath = atvService.GetPath() & "DAT\MDF\UOM.MDF"
        End If
        'Data.OleDb.OleDbException message:Cannot open database. It may not be a database that your application recognizes, or the file may be corrupt.
        'the reason is that the mdf file is readonly
        'so make sure this file is not readonly
        Dim fi As New FileInfo(newDBPath)
        If fi.IsReadOnly Then
            fi.IsReadOnly = False
        End If
        ' Rows come ordered by ID. The first row whose Unit equals the current Uom is taken; with
        ' an empty Uom the loop stops at once, and without a match row 0 is used. Example: a Uom
        ' matching the third row returns that row's Decimal value.
        Dim uomTable As DataTable = DatabaseHelper2.Instance.GetOrderedDataTable("tbl" + VariableType, "ID", newDBPath)
        Dim uomRecord As DataRow = Nothing
        For index As Integer = 0 To uomTable.Rows.Count - 1
            If Not String.IsNullOrEmpty(Me.Uom) Then
                If uomTable.Rows(index)("Unit") = Me.Uom Then
                    uomRecord = uomTable.Rows(index)
                    Exit For
                End If
            Else
                Exit For
            End If
        Next
        If uomRecord Is Nothing Then
            uomRecord = uomTable.Rows(0)
        End If

        Return Convert.ToInt32(uomRecord("Decimal"))
    End Function
    Private Function ConvertValue(ByVal orginValue As String) As String
        Dim nfo As New System.Globalization.NumberFormatInfo()
        Dim sep As Char = nfo.NumberDecimalSeparator.Chars(0)
        ' Parses with the current culture; a string that fails to parse leaves parseValue at 0 and
        ' is returned unchanged.
        Dim convertedValue As String = orginValue


        Dim parseValue As Double = 0.0
        'Extract allowed UOM from UOM.MDF take decimal point value as round number in Aspen EDR.
        Double.TryParse(orginValue, parseValue)

        Dim dp As Long = GetDecimalPoint()
        ' Only non-zero values with a fractional part are rounded, using the fixed-point format
        ' with GetDecimalPoint decimals: with 3 decimals '2.71828' becomes '2.718', while '5',
        ' '0.0' and any value with 0 or -1 decimals are returned as given.
        If parseValue <> 0 AndAlso dp > 0 Then
            If Not (Math.Floor(parseValue) = Math.Ceiling(parseValue)) Then
                convertedValue = parseValue.ToString("F" & dp.ToString())
            End If
        End If
        Return convertedValue
    End Function

    'Function to return the DI value that has been coverted to the UOM, if given.
    ' If the UOM is not given, then it returns the DI value
    ' Input
    '  UomString - New Units of Measure of the Value to be returned
    ' Output
    '  Function returns the DI value that will be returned in the form of the New UOM

    Function GetValue(Optional ByVal UomString As String = "", Optional trim As Boolean = False) As Object
        ' Converts only when the scalar is a physical quantity, a target unit is given and a
        ' display value exists; the source unit comes from Uom, so bound elements convert from the
        ' array's unit. The target passes through GetValidUom, so an unknown unit falls back to
        ' mUom and, for an unbound scalar, yields the number unchanged. Every other case returns
        ' Inp, typed by category.
        Dim usUom As ATVUOMCls
        Dim atvService As IATVService
        Dim NewUom As String
        Dim vData As Object


        If (mCategory = AtvDataType.adPQ And Len(UomString) > 0 And Len(szInp) > 0) Then


            NewUom = GetValidUom(UomString)
            atvService = CType(mApp.ATVService, IATVService)
            usUom = CType(atvService.GetUom(mVType), ATVUOMCls)

            If usUom Is Nothing Then
                vData = Me.Inp
            Else

                With usUom
                    vData = .ConvertUnit(CDouble(Inp), .GetUOMIndex(Uom), .GetUOMIndex(NewUom))
                    ' Trimming applies the target unit's rule and keeps trailing zeros only when
                    ' the ShowTrailingZeros setting is 1.
                    If trim Then
                        Dim trailingZero As Boolean = False
                        If ConfigHelper.GetConfigHeper().SettingsSection.Settings.ShowTrailingZeros = 1 Then
                            trailingZero = True
                        End If
                        vData = .Trim_Renamed(vData, usUom.GetUOMIndex(NewUom), trailingZero)
                    End If

                End With
                usUom = Nothing
            End If

        Else
            vData = Me.Inp
        End If

        Return vData

    End Function
    Public Property Value(Optional ByVal UomString As String = "") As Object Implements ATVInterfacesVB.IATVScalar.Value
        Get
            ' The getter is GetValue without trimming.
            Return GetValue(UomString)
        End Get
        Set(ByVal Value As Object)
            ' Be careful on how you set these optional parameters
            ' You should either explictly pass the parameter values to the function
            ' or set them to their "empty" equivalents before assigning data to them
            If VarType(Value) = VariantType.Null Then
                ' Null resets the source to default in the applications listed here and counts as
                ' input elsewhere. A value equal to the initial value counts as default in these
                ' applications only when the initial value is empty or '0'. Unlike szValue and
                ' SetField, 'Teams' is not in these lists and takes the Case Else path.
                Select Case mApp.Name
                    Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                        Me.Source = ATVInterfacesVB.ATVDataSource.adDefaultTor
                    Case Else
                        Me.Source = ATVInterfacesVB.ATVDataSource.adInputTor
                End Select
            ElseIf CStr(Value) = m_InitialValue Then
                Select Case mApp.Name
                    Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                        If m_InitialValue = "" Or m_InitialValue = "0" Then
                            Me.Source = ATVInterfacesVB.ATVDataSource.adDefaultTor
                        Else
                            Me.Source = ATVInterfacesVB.ATVDataSource.adInputTor
                        End If
                    Case Else
                        Me.Source = ATVInterfacesVB.ATVDataSource.adInputTor
                End Select
            Else
                Me.Source = ATVInterfacesVB.ATVDataSource.adInputTor
            End If
            ' Inp goes through szInp, which with mConvert still True already derives an SI copy;
            ' that copy is replaced further down.
            Inp = Value
            If UomString <> "" Then
                ' The Uom setter keeps the stored number and recomputes the SI copy in the new
                ' unit, so the value is read as being in UomString rather than converted to it.
                Uom = UomString
            End If
            Dim atvService As IATVService, convUom As ATVUOMCls
            mConvert = False ' Temporarily disable the auto-conversion mechanism
            atvService = mApp.ATVService ' Create a reference to ATVService
            If VarType(Value) = VariantType.Null Then ' Special handling of Variant Null
                InpPureSI = Value
            Else
                convUom = CType(atvService.GetUom(mVType), ATVUOMCls)
                ' Without a unit object the SI copy is the value itself, and the early exit has to
                ' restore mConvert.
                If convUom Is Nothing Then
                    ' This is now done in the setter of the InpPureSI property: mInpPureSI = Value
                    InpPureSI = Value
                    mConvert = True
                    Exit Property
                End If
                With convUom
                    'here is where we set the unit, notice the call to convInpPureSI, if we had done just convInp at this point
                    'there would be a loss of precision

                    InpPureSI = .ConvertUnit(CDouble(Inp), .GetUOMIndex(mUom), .DefaultUOM(9))
                End With
                convUom = Nothing
            End If
            mConvert = True ' Enable auto conversion

        End Set
    End Property

    Private Property szInp() As String
        Get
            ' Reads the bound element's display string when there is one, otherwise mInp without
            ' trailing spaces.
            If Not mArray Is Nothing Then
                szInp = mArray.szValues(mElement)
            Else
                szInp = RTrim(mInp)
            End If
        End Get
        Set(ByVal Value As String)
            ' Common store path for display values: marks the application dirty, stores through
            ' SetInternalValue, mirrors into the array element, rechecks status and rewrites bound
            ' cells.
            If mApp.DoCheck = True Then mApp.IsDirty = True 'set application status to dirty
            SetInternalValue(Value)

            If Not mArray Is Nothing Then
                mArray.Values(mElement, "") = Value
            End If

            Call CheckStatus()
            If Not mApp Is Nothing Then RefreshExcel()
            If Not mApp Is Nothing Then RefreshExcelGear()

            ' Only unbound scalars redraw their controls here.
            If mArray Is Nothing Then
                If Not mControl Is Nothing Then
                    ' Controls are updated on the WPF dispatcher thread. When called from another
                    ' thread, BeginInvoke queues the update, so it can run after this setter has
                    ' returned. With no WPF application in the host they are updated here.
                    If System.Windows.Application.Current Is Nothing OrElse System.Windows.Application.Current.Dispatcher.CheckAccess() Then
                        ' The dispatcher thread is the current thread
                        mControl.SetData("", 0)
                    Else
                        System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub() mControl.SetData("", 0))
                    End If



                End If
            End If
        End Set
    End Property

    Public Property szValue() As String Implements ATVInterfacesVB.IATVScalar.szValue
        Get
            szValue = szInp
        End Get
        Set(ByVal Value As String)
            ' Follows the source rules of Value, except that the tested cases are a list value
            ' equal to the initial value or an empty non-list value, and 'Teams' is among the
            ' listed applications. Example: in 'Tasc' with initial value '0', assigning '' to a
            ' numeric scalar sets the default source.
            If (Value = m_InitialValue And mCategory = AtvDataType.adList) Or (Value = "" And mCategory <> AtvDataType.adList) Then
                Select Case mApp.Name
                    Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "Teams", "CoilWound"
                        If m_InitialValue = "" Or m_InitialValue = "0" Then
                            Me.Source = ATVInterfacesVB.ATVDataSource.adDefaultTor
                        Else
                            Me.Source = ATVInterfacesVB.ATVDataSource.adInputTor
                        End If
                    Case Else
                        Me.Source = ATVInterfacesVB.ATVDataSource.adInputTor
                End Select
            Else
                Me.Source = ATVInterfacesVB.ATVDataSource.adInputTor
            End If
            szInp = Value
            mConvert = False ' Temporarily disable the conversion mechanism
            Dim atvService As IATVService, convUom As ATVUOMCls
            atvService = mApp.ATVService ' Create ATVService interface
            convUom = CType(atvService.GetUom(mVType), ATVUOMCls)
            If (convUom Is Nothing) Or (Value = "") Then 'cannot set szValuePureSI to Nothing; setter will fail with NullReferenceException
                ' Empty or unit-less values are copied to the SI side; szInpPureSI's setter runs
                ' with mConvert False, so it leaves the display value alone.
                szInpPureSI = Value
                mConvert = True
                Exit Property
            End If
            With convUom

                'here is where we set the unit, notice the call to convInpPureSI, if we had done just convInp at this point
                'there would be a loss of precision
                InpPureSI = convUom.ConvertUnit(CDouble(Inp), convUom.GetUOMIndex(mUom), convUom.DefaultUOM(9))

            End With
            convUom = Nothing
            mConvert = True ' Enable conversion
        End Set
    End Property

    Public Sub Clear() Implements IATVScalar.Clear
        ' Empties the display, list-text and SI strings and resets the source to default, but
        ' leaves the bound array element, mStatus and controls as they are; mApp must be set.
        mText = ""
        mInp = ""
        mInpPureSI = ""
        mSource = ATVInterfacesVB.ATVDataSource.adDefaultTor
        If mApp.DoCheck Then
            If Not mControl Is Nothing Then mControl.SetAppDirty(mApp)
        End If
    End Sub

    Private Sub SetInternalValuePureSI(ByRef vData As String)
        ' Stores the SI string and refreshes list text; only while mConvert is True does it also
        ' rewrite mInp, converting from DefaultUOM(9) to mUom.
        mInpPureSI = vData
        If mCategory = AtvDataType.adList Then mText = GetListText()
        If mConvert Then
            ' Without an application the display copy is left untouched; empty or unit-less values
            ' are copied across as they are.
            If mApp Is Nothing Then Exit Sub
            Dim convUom As ATVUOMCls
            Dim atvService As IATVService = mApp.ATVService
            convUom = CType(atvService.GetUom(mVType), ATVUOMCls)
            If convUom Is Nothing Or vData = "" Then
                mInp = vData
                Exit Sub
            End If
            With convUom
                mInp = GetStringData(.ConvertUnit(CDouble(mInpPureSI), .DefaultUOM(9), .GetUOMIndex(mUom)), mCategory)
            End With
        End If
    End Sub

    Public Function GetFieldStatus(Optional ByVal UpdateStatus As Boolean = False) As Short
        ' Returns 0 only for a required, enabled field whose display value is empty, or a list
        ' field whose text cannot be found for its value; every other combination returns 1.
        ' Example: a required, enabled list with value '3' and no matching list entry or material
        ' name gives 0. Required and Enabled are read from a bound element when there is one.
        Dim fieldStatus As Short
        If Required Then
            If Enabled Then
                If Len(szInp) > 0 Then
                    If mCategory = AtvDataType.adList Then
                        If String.IsNullOrEmpty(mText) Then mText = GetListText()
                        If String.IsNullOrEmpty(mText) Then
                            fieldStatus = 0
                        Else
                            fieldStatus = 1
                        End If
                    Else
                        fieldStatus = 1
                    End If
                Else
                    fieldStatus = 0
                End If
            Else
                fieldStatus = 1
            End If
        Else
            fieldStatus = 1
        End If
        ' With UpdateStatus True the result goes straight into mStatus and the array element,
        ' without the control or node notifications of the Status setter.
        If UpdateStatus Then
            mStatus = fieldStatus
            If Not mArray Is Nothing And mElement > 0 Then mArray.StatusElement(mElement) = fieldStatus
        End If
        Return fieldStatus
    End Function

    Public Sub CheckStatus()
        ' Vocabulary scalars and applications with checking off are skipped.
        If mCategory = AtvDataType.adVocab Then Exit Sub
        If Not mApp.DoCheck Then Exit Sub
        Dim newStatus As Integer = GetFieldStatus(False)
        ' A changed status is stored, mirrored and signalled like the Status setter does; an
        ' unchanged status still recolours the controls while the source is default.
        If Not (newStatus = mStatus) Then
            mStatus = newStatus
            If Not mArray Is Nothing And mElement > 0 Then mArray.StatusElement(mElement) = newStatus
            If Not mControl Is Nothing Then mControl.ChangeColor(newStatus)
            If mNodeIndex > 0 Then mApp.StatusNotify(CStr(mNodeIndex))
            If mNodeIndex1 > 0 Then mApp.StatusNotify(CStr(mNodeIndex1))
        ElseIf mSource = ATVInterfacesVB.ATVDataSource.adDefaultTor Then
            If Not mControl Is Nothing Then mControl.ChangeColor(newStatus)
        End If
    End Sub

    Public Function SetArray(ByVal vArray As ATVInterfacesVB.IATVArray, ByVal vElement As Short) As Object
        ' Binds the scalar to element vElement of vArray; from then on getters with an element
        ' check read that element, and setters mirror into it.
        mArray = vArray
        mElement = vElement
    End Function

    Public Sub ConvertUom(ByVal UomIn As String)
        ' Converts the stored display value into UomIn, keeping the physical quantity, unlike the
        ' Uom setter, which keeps the number. The SI copy is not touched because it does not
        ' depend on the display unit. Special unit codes are mapped back to unit text first;
        ' DisplayExcel applies the reverse mapping when writing units to cells.
        UomIn = SpecialCharacterHelper.ReplaceUnitSpecialCode(UomIn, True)
        Dim convUom As ATVUOMCls
        Dim NewUom As String
        Dim atvService As IATVService = mApp.ATVService
        If mCategory = AtvDataType.adPQ And Len(UomIn) > 0 Then
            NewUom = GetValidUom(UomIn)
            If Len(szInp) > 0 Then
                ' A value with the same unit, compared ignoring case, or a type without unit
                ' object returns before mUom changes.
                If UCase(NewUom) = UCase(mUom) Then Exit Sub
                convUom = CType(atvService.GetUom(mVType), ATVUOMCls)
                If convUom Is Nothing Then Exit Sub
                With convUom
                    mInp = .ConvertUnit(CDouble(Inp), .GetUOMIndex(mUom), .GetUOMIndex(NewUom))
                End With
                If Not mArray Is Nothing Then mArray.ConvertUom(NewUom)
            Else
                ' With no display value only the unit changes; an empty array just takes the unit,
                ' a non-empty one converts its values.
                If Not mArray Is Nothing Then
                    If mArray.IsEmpty() Then
                        mArray.Uom0 = NewUom
                    Else
                        mArray.ConvertUom(NewUom)
                    End If
                End If
            End If
            mUom = NewUom
            If Not mControl Is Nothing Then
                If System.Windows.Application.Current Is Nothing OrElse System.Windows.Application.Current.Dispatcher.CheckAccess() Then
                    mControl.SetData("", 0)
                Else
                    System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub() mControl.SetData("", 0))
                End If
            End If
            If Not mApp Is Nothing Then RefreshExcel()
            ' The second cell collection is refreshed through RefreshExcelGearEx, which writes
            ' with DisplayExcel.
            If Not mApp Is Nothing Then RefreshExcelGearEx()
        End If
    End Sub

    Private Function GetValidUom(ByVal NewUom As String) As String
        Dim validUom As String
        ' Asks the service for the form of NewUom it knows for this variable type; an empty answer
        ' keeps the current mUom.
        Dim atvService As IATVService = mApp.ATVService
        validUom = atvService.GetUomString(mVType, NewUom)
        If validUom = "" Then validUom = mUom
        Return validUom
    End Function

    Public Sub SetField(ByVal vData As String) Implements IATVScalar.SetField
        ' Stores a value without marking the application dirty, rechecking status or redrawing
        ' controls; LoadFromXElement uses it for saved values. The SI copy is derived through
        ' SetInternalValue while mConvert is True.
        SetInternalValue(vData)
        Dim oldSource As ATVInterfacesVB.ATVDataSource
        ' Without an application such a default-like value gets the default source. In the Case
        ' Else branches an input source stays input and only a default one is promoted.
        If (vData = m_InitialValue And mCategory = AtvDataType.adList) Or (vData = "" And mCategory <> AtvDataType.adList) Then
            If Not mApp Is Nothing Then
                Select Case mApp.Name
                    Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "Teams", "CoilWound"
                        If m_InitialValue = "" Or m_InitialValue = "0" Then
                            Source = ATVInterfacesVB.ATVDataSource.adDefaultTor
                        Else
                            Source = ATVInterfacesVB.ATVDataSource.adInputTor
                        End If
                    Case Else
                        If Source = ATVInterfacesVB.ATVDataSource.adDefaultTor Then Source = ATVInterfacesVB.ATVDataSource.adInputTor
                End Select
            Else
                Source = ATVInterfacesVB.ATVDataSource.adDefaultTor
            End If
        Else
            If Source = ATVInterfacesVB.ATVDataSource.adDefaultTor Then Source = ATVInterfacesVB.ATVDataSource.adInputTor
        End If
        ' The element's source is read before mArray.SetField and written back after it, so the
        ' element keeps the source it had whatever that call does.
        If Not mArray Is Nothing Then
            oldSource = mArray.Source(mElement)
            mArray.SetField(vData, mElement)
            mArray.Source(mElement) = oldSource
        End If
        If Not mApp Is Nothing Then RefreshExcel()
        If Not mApp Is Nothing Then RefreshExcelGear()
    End Sub

    Public Sub SetValue(ByRef vData As String, Optional ByRef Elem As Short = 0)
        ' Like szValue but without source handling or dirty flag: stores, mirrors into the array,
        ' rechecks status, redraws controls on the dispatcher thread and rewrites bound cells.
        SetInternalValue(vData)
        If Not mArray Is Nothing Then mArray.SetValue(vData, mElement)
        CheckStatus()
        If Not mControl Is Nothing Then
            If System.Windows.Application.Current Is Nothing OrElse System.Windows.Application.Current.Dispatcher.CheckAccess() Then
                mControl.SetData("", 0)
            Else
                System.Windows.Application.Current.Dispatcher.BeginInvoke(Sub() mControl.SetData("", 0))
            End If
        End If
        RefreshExcel()
        RefreshExcelGear()
    End Sub

    Private Sub SetInternalValue(ByRef vData As String)
        ' Stores the display string and refreshes list text. While mConvert is True the display
        ' string is first copied as the SI value, which stays when there is no application, no
        ' unit object or an empty value; otherwise it is converted from mUom to DefaultUOM(9).
        mInp = vData
        If mCategory = AtvDataType.adList Then mText = GetListText()
        If mConvert Then
            mInpPureSI = mInp
            If mApp Is Nothing Then Exit Sub
            Dim convUom As ATVUOMCls
            Dim atvService As IATVService = mApp.ATVService
            convUom = CType(atvService.GetUom(mVType), ATVUOMCls)
            If convUom Is Nothing Or vData = "" Then
                mInpPureSI = vData
                Exit Sub
            End If
            With convUom
                ' The SI copy is derived from the display value at double precision. Setters that
                ' already hold the SI value store it directly and switch mConvert off.
                mInpPureSI = GetStringData(.ConvertUnit(CDouble(mInp), .GetUOMIndex(mUom), .DefaultUOM(9)), mCategory)
            End With
        End If
    End Sub

    Private Function GetListText() As String
        Dim alist As ATVList
        Dim iindex As Short
        Dim atvService As IATVService
        ' Returns the list text for the stored display value, or an empty string when that value
        ' is empty or no text is found.
        GetListText = ""
        If Not (mInp = "") Then
            ' Property-method variables take their text from a companion scalar: 'Str' is appended
            ' to the name in 'Tasc' and 'Acol', 'String' elsewhere, so 'HotPropMethod' in 'Acol'
            ' reads 'HotPropMethodStr'. Without that companion the list lookup below is used.
            If InStr(UCase(mVName), UCase("PROPMETHOD")) Or InStr(UCase(mVName), UCase("PROPERTYMETHOD")) Or InStr(UCase(mVName), UCase("FREEWATERMETHOD")) Then
                Dim newStrScalar As String
                Select Case mApp.Name
                    Case "Tasc", "Acol"
                        newStrScalar = "Str"
                    Case Else
                        newStrScalar = "String"
                End Select
                newStrScalar = mVName & newStrScalar
                If Not mApp.Scalars(newStrScalar) Is Nothing Then
                    GetListText = mApp.Scalars(newStrScalar).Value
                    'change the retrived method's text from list to retrieve from results
                    Exit Function
                End If
            End If

            atvService = mApp.ATVService ' Create a reference to ATVService

            alist = atvService.GetList(mVType, mApp.Language, True) 'ReadList returns an ATVList object at the given Language
            If Not (alist Is Nothing) Then
                'GetListIndex works simmilar to FindValue in a Collection, just return a -30000 if index out of boundaries
                iindex = alist.GetListIndex(mInp)

                If iindex <> -30000 Then
                    GetListText = alist.Item(iindex).Item
                Else
                    'Read material name for the material list types
                    Select Case mVType

                        ' Material and gasket list types fall back to a material name lookup by
                        ' the stored value, with kind 1 for materials and 2 for gaskets.
                        Case "MatGeneric", "MatGenericNoTeams", "HTFSMatGeneric", "HTFSMatGenericNoTeams"

                            ' to get the name of material, call method GetMaterialName to get the name of material from local mat.xml if the name come from result.xml is empty.
                            GetListText = atvService.GetMaterialName(mInp, 1)

                        Case "GasketMtl", "HTFSGasketMtl"
                            GetListText = atvService.GetMaterialName(mInp, 2)

                        Case Else
                            GetListText = ""
                    End Select
                End If
            End If
        End If
    End Function

    'Function to TrimDecimal values of mUom
    Function TrimMe() As String

        Dim Trimmed As String
        Dim DecimalPoints As Long
        Dim myUOMObject As ATVUOMCls
        Dim atvService As IATVService

        ' Formats the display value with limited decimals; categories other than physical quantity
        ' and numeric return szValue unchanged.
        If mCategory <> AtvDataType.adPQ And Not (mCategory = AtvDataType.adNumeric) Then
            TrimMe = szValue
            Exit Function
        End If

        DecimalPoints = -1
        ' Decimals come from the attached controls when they report them; a throwing control is
        ' ignored and leaves -1.
        If Not mControl Is Nothing Then
            Try
                DecimalPoints = mControl.DecimalPoints()
            Catch ex As Exception
            End Try

        End If

        atvService = mApp.ATVService ' Create a reference to the ATVService

        Select Case mCategory
            Case AtvDataType.adPQ

                ' Without control decimals, quantities use the unit object's trimming for mUom
                ' without trailing zeros and plain numbers use 2 decimals; a non-numeric stored
                ' value is returned as it is.
                If IsNum(mInp) = True Then
                    If DecimalPoints >= 0 Then
                        Trimmed = TrimDecimal(CDouble(szValue), DecimalPoints)
                    Else
                        'Extract allowed UOM from UOM.MDF take decimal point value as round number in Aspen EDR.
                        myUOMObject = CType(atvService.GetUom(mVType), ATVUOMCls)
                        Trimmed = myUOMObject.Trim_Renamed(CDouble(szValue), myUOMObject.GetUOMIndex(Me.mUom), False)
                    End If
                Else
                    Trimmed = mInp
                End If

            Case AtvDataType.adNumeric
                If IsNum(mInp) = True Then
                    If DecimalPoints >= 0 Then
                        Trimmed = TrimDecimal(CDouble(szValue), DecimalPoints)
                    Else
                        Trimmed = TrimDecimal(CDouble(szValue), 2)
                    End If
                Else
                    Trimmed = mInp
                End If
        End Select
        myUOMObject = Nothing

        TrimMe = Trimmed

    End Function
    Public Sub AddControl(ByVal MyControl) Implements ATVInterfacesVB.IATVScalar.AddControl
        ' Controls are mirrored to the bound array as well.
        If Not mArray Is Nothing Then Call mArray.AddControl(MyControl)
        If mControl Is Nothing Then mControl = New CControls
        Call mControl.Add(MyControl)
    End Sub
    Public Sub RemoveControl(ByVal MyControl) Implements ATVInterfacesVB.IATVScalar.RemoveControl
        If Not mArray Is Nothing Then mArray.RemoveControl(MyControl)
        If mControl Is Nothing Then Exit Sub
        mControl.Remove(MyControl)
        If mControl.Count = 0 Then mControl = Nothing
    End Sub

    'Function to tell whether the data member mInp is empty
    Public Function IsEmpty() As Boolean Implements IATVScalar.IsEmpty
        ' Tests only the scalar's own mInp, not a bound array element; SaveToXMLString uses it to
        ' skip empty scalars.
        If Len(mInp) = 0 Then IsEmpty = True Else IsEmpty = False
    End Function


    Private Sub LoadFromXMLString(ByVal XMLString As String) Implements ATVINTERFACESLib.IATVPersistence.LoadFromXMLString
        Dim Xdoc As XElement

        ' Parses the string as a single element and hands it to LoadFromXElement.
        Xdoc = XElement.Parse(XMLString)

        If Xdoc Is Nothing Then
            Exit Sub
        Else
            LoadFromXElement(Xdoc)
        End If
    End Sub

    Public Sub LoadFromXElement(ByVal Xdoc As XElement)
        Dim Text As String
        ' Runs of six and five tabs that SaveToXMLString swaps for placeholder sequences.
        Const HC As String = vbTab & vbTab & vbTab & vbTab & vbTab & vbTab
        Const HC1 As String = vbTab & vbTab & vbTab & vbTab & vbTab

        ' Reads the child elements in document order: value through SetField, source directly into
        ' mSource, and uom through Uom0.
        For Each Nod As XElement In Xdoc.Nodes().OfType(Of XElement)()
            ' Line breaks are removed and the text is trimmed before any element is interpreted.
            Text = RTrim(Nod.Value).Replace(Environment.NewLine, "").Trim()
            Select Case Nod.Name
                Case "value"
                    ' Nod.Value is already entity-decoded, so these lines decode a second time. A
                    ' string saved containing the text "&lt;" loads back as "<".
                    Text = Replace(Text, "&amp;", "&")
                    Text = Replace(Text, "&gt;", ">")
                    Text = Replace(Text, "&lt;", "<")
                    ' The six-character placeholder is replaced before the five-character one,
                    ' because the shorter one is contained in the longer and would otherwise leave
                    ' a stray character.
                    Text = Replace(Text, "??????", HC)    'HC1 and HC are internal chars
                    Text = Replace(Text, "?????", HC1)
                    If Text = "" Then
                        SetField(Text)
                    Else
                        Select Case Category
                            ' Numeric categories pass through Val, which reads a period as decimal
                            ' separator and stops at the first character it cannot use: '12.5 '
                            ' gives 12.5 and '7abc' gives 7.
                            Case AtvDataType.adDouble, AtvDataType.adSingle, AtvDataType.adInteger
                                SetField(Val(Text))
                            Case Else
                                SetField(Text)
                        End Select
                    End If
                Case "source"
                    ' Saved files put source after value, so this overrides whatever source
                    ' SetField chose; unknown names leave mSource unchanged.
                    Select Case Text
                        Case "User"
                            mSource = ATVInterfacesVB.ATVDataSource.adInputTor
                        Case "Calculated"
                            mSource = ATVInterfacesVB.ATVDataSource.adOutputTor
                        Case "Default"
                            mSource = ATVInterfacesVB.ATVDataSource.adDefaultTor
                        Case "Simulator"
                            mSource = ATVInterfacesVB.ATVDataSource.adImportedTor
                    End Select
                Case "uom"

                    Text = CorrectUnit(CType(mApp.ATVService, IATVService), Text, mVType)

                    ' A warning is recorded only when a unit is already set, differs from the
                    ' loaded one and is not '-', and the loaded unit matches no entry of the unit
                    ' object's Coef(1, i) column, compared ignoring case and surrounding spaces.
                    If Not String.IsNullOrEmpty(mUom) AndAlso Not String.IsNullOrEmpty(Text) AndAlso Not mUom.Equals(Text) AndAlso Not mUom.Equals("-") Then

                        Dim usUOM As ATVUOMCls = CType(CType(mApp.ATVService, IATVService).GetUom(mVType), ATVUOMCls)
                        Dim isUomKnown As Boolean = False
                        With usUOM
                            For i As Integer = 0 To .Count - 1
                                If DirectCast(.Coef(1, i), String).Trim().Equals(Text.Trim(), StringComparison.OrdinalIgnoreCase) Then
                                    isUomKnown = True
                                End If
                            Next
                        End With
                        If (isUomKnown = False) Then
                            mApp.AddLoadWarning(String.Format(Localization.ATVDataServer.UOMMissing, Text, mVType, mVName))
                        End If
                    End If


                    ' Only physical quantities take the loaded unit, through Uom0, so no stored
                    ' number is converted. Saved files list uom before value, so the value that
                    ' follows is stored and turned into SI in this unit.
                    If mCategory = AtvDataType.adPQ And Text <> "" And Text <> mUom Then Uom0 = Text


            End Select

        Next
    End Sub

    Private Function SaveToXMLString() As String Implements ATVINTERFACESLib.IATVPersistence.SaveToXMLString
        ' Produces a scalar element with optional uom, value and source children, or an empty
        ' string when nothing is to be saved or building fails. In 'Teams' the 'ExchVess' scalar
        ' is saved as user input whatever its source.
        If App.Name = "Teams" _
        Then If Name = "ExchVess" Then mSource = ATVInterfacesVB.ATVDataSource.adInputTor
        ' Empty scalars are skipped, and so are default-sourced ones unless the scalar is a
        ' results scalar or the service asks for defaults to be saved.
        If IsEmpty() = True _
        Or (mSource = ATVInterfacesVB.ATVDataSource.adDefaultTor _
        And Not m_Type = "results" _
        And Not DirectCast(mApp.ATVService, IATVService).SaveDefaultScalars) Then

            Return String.Empty
        End If

        Try
            Dim theDocment As New XmlDocument
            Dim xScalar, xValue, xSource As XmlElement
            xScalar = theDocment.CreateElement("scalar")
            xValue = theDocment.CreateElement("value")
            xSource = theDocment.CreateElement("source")

            xScalar.SetAttribute("name", mVName)
            Dim strValue As String
            Dim atvService As IATVService = DirectCast(mApp.ATVService, IATVService)
            Select Case mCategory
                Case AtvDataType.adString
                    Dim HC As String = vbTab & vbTab & vbTab & vbTab & vbTab & vbTab
                    Dim HC1 As String = vbTab & vbTab & vbTab & vbTab & vbTab
                    strValue = atvService.StripChr34(szValue)

                    ' Only one substitution branch runs: a value with a six-tab run gets only that
                    ' run replaced, and the two character pairs holding control characters are
                    ' rewritten to printable pairs only when no tab run is present.
                    If InStr(1, strValue, HC) Then 'replace subsitute characters by unused character combination
                        strValue = Replace(strValue, HC, "??????")
                    ElseIf InStr(1, strValue, HC1) Then 'replace subsitute characters by unused character combination
                        strValue = Replace(strValue, HC1, "?????")
                    Else
                        strValue = Replace(strValue, Chr(32) & Chr(30), Chr(32) & Chr(124))
                        strValue = Replace(strValue, Chr(45) & Chr(16), Chr(45) & Chr(45))
                    End If
                    xValue.InnerText = strValue
                Case AtvDataType.adVocab, AtvDataType.adMessage
                    xValue.InnerText = szValue
                Case AtvDataType.adBool
                    xValue.InnerText = szValue
                Case Else
                    ' Numeric values must be numbers to be saved; the invariant string from the
                    ' type converter keeps a period as decimal separator, so 1.5 is written '1.5'
                    ' on a comma-decimal system as well.
                    If Not IsNum(szValue) Then Return String.Empty

                    Dim tc As TypeConverter = TypeDescriptor.GetConverter(Me.Value)

                    If Not tc Is Nothing Then
                        strValue = tc.ConvertToInvariantString(Me.Value)
                    End If

                    If Not strValue Is Nothing Then
                        xValue.InnerText = strValue.Trim()
                    Else
                        Return String.Empty
                    End If
                    Dim xUom As XmlElement = theDocment.CreateElement("uom")
                    xScalar.AppendChild(xUom)
                    xUom.InnerText = Uom
            End Select
            xScalar.AppendChild(xValue)

            ' Imported values are written as 'User', so after reload they come back with the input
            ' source.
            Select Case mSource
                Case ATVInterfacesVB.ATVDataSource.adInputTor
                    xSource.InnerText = "User"
                Case ATVInterfacesVB.ATVDataSource.adOutputTor
                    xSource.InnerText = "Calculated"
                Case ATVInterfacesVB.ATVDataSource.adDefaultTor
                    xSource.InnerText = "Default"
                Case ATVInterfacesVB.ATVDataSource.adImportedTor
                    xSource.InnerText = "User"
            End Select
            xScalar.AppendChild(xSource)
            theDocment.AppendChild(xScalar)

            Try


                ' The built XML is parsed again as a check; a failure is shown in a message box,
                ' but the string is still returned.
                Dim ms As MemoryStream = New MemoryStream(Encoding.Unicode.GetBytes(theDocment.InnerXml))
                XDocument.Load(ms)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Aspen EDR")
            End Try
            SaveToXMLString = theDocment.InnerXml

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    Private Sub Class_Initialize_Renamed()
        ' mCategory starts at -1, outside every category until Category is set; mStatus starts at
        ' 1, the completed status, and mConvert at True, so the first stores derive the SI copy.
        mCategory = -1
        mControl = Nothing
        mEnabled = True
        mElement = 0
        mArray = Nothing
        mStatus = 1
        mApp = Nothing
        mText = ""
        mNodeIndex = 0
        mNodeIndex1 = 0
        mExcelCells = New clsExcelCells
        mExcelGearCells = New clsExcelCells

        ReDim mParam(0) 'keeps reference to parameters (Language, Components...)
        mSource = ATVInterfacesVB.ATVDataSource.adDefaultTor
        mConvert = True
        m_EngineStatus = -1 ' not defined by default
        m_Error = False
        m_Warning = False
        m_Alias = ""
        m_Plot = False

    End Sub

    Friend Sub New()
        MyBase.New()

        Call Class_Initialize_Renamed()

    End Sub

    Public Function SetToArray() As ATVInterfacesVB.IATVArray Implements ATVInterfacesVB.IATVScalar.SetToArray
        ' Builds a new one-element array holding this scalar's value, unit, type, name, required
        ' flag, list text and category, with Scalar pointing back here; this call does not bind
        ' this scalar to the new array.
        Dim V As New ATVArray
        With V
            .SetSize(1, mInp, True)
            .Uom0 = mUom
            .VType = mVType
            .VName = mVName
            .Required = mRequired
            .Text(1) = mText
            .Category = mCategory
            .Scalar = Me
            .App = mApp
        End With
        Return V
    End Function

    Private Sub Class_Terminate_Renamed()
        mControl = Nothing
        mArray = Nothing
        mApp = Nothing
        mExcelCells = Nothing
        mExcelGearCells = Nothing
    End Sub

    'Add reference to xlcell in clsExcelCells so that it 
    'can be automatically updated
    Public Sub AddToExcelCells(ByRef xlCell As Object, ByRef DisplayType As Short, ByRef Element As Short)
        Dim myCell As clsExcelCell
        Dim ref As String
        Dim theRef As Object
        If mApp Is Nothing Then Exit Sub

        theRef = xlCell
        ' The key is the sheet index in two digits, the column in four and the row in four: sheet
        ' 3, column 12, row 45 gives '0300120045'. An existing entry for the same cell is
        ' replaced, so each cell is bound to this scalar once.
        ref = Format(theRef.Parent.Index, "00") & Format(theRef.Column, "0000") & Format(theRef.Row, "0000")
        theRef = Nothing
        myCell = mExcelCells.Item(ref)
        If Not myCell Is Nothing Then
            'remove the old one have the same coordinance as the 
            'new one, granted that the user can only have one scalar at the time
            mExcelCells.Remove(ref)
        End If
        myCell = mExcelCells.Add(xlCell, "", DisplayType, Element, 0, 0, ref, "", Nothing)
        ' Application status 200 outlines value cells with border colour index 5 (display types
        ' ending in 11, lists excepted, and 13); status 100 reads the cell content back into the
        ' scalar through GetValueFromExcel.
        If mApp.Status = 200 Then
            With myCell
                Select Case DisplayType Mod 100
                    Case 11
                        If Not (mCategory = AtvDataType.adList) Then .xlCell.BorderAround(ColorIndex:=5)
                    Case 13
                        .xlCell.BorderAround(ColorIndex:=5)
                End Select
            End With
        ElseIf mApp.Status = 100 Then

            GetValueFromExcel(myCell)


        End If
        ' Cells are written only while the application allows cell writes.
        If Not (mApp.EnableExcel) Then Exit Sub
        DisplayExcel(myCell)
    End Sub

    Public Sub AddToExcelCellsGear(ByVal sheetID As String, ByRef xlCell As Object, ByRef DisplayType As Short, ByRef Element As Short, Optional ByVal compositeUnitComment As String = "")
        ' Same binding as AddToExcelCells, but keyed by the given sheet id plus column and row,
        ' stored in the second collection, written through DisplayExcelGear and without the
        ' EnableExcel check.
        Dim myCell As clsExcelCell
        Dim ref As String
        Dim theRef As Object
        If mApp Is Nothing Then Exit Sub

        theRef = xlCell
        ref = sheetID _
      & Format(theRef.Column, "0000") _
      & Format(theRef.Row, "0000")
        theRef = Nothing
        myCell = mExcelGearCells.Item(ref)
        If Not myCell Is Nothing Then
            'remove the old one have the same coordinance as the 
            'new one, granted that the user can only have one scalar at the time
            mExcelGearCells.Remove(ref)
        End If
        myCell = mExcelGearCells.Add(xlCell, "", DisplayType, Element, 0, 0, ref, compositeUnitComment, Nothing)
        If mApp.Status = 200 Then
            With myCell
                Select Case DisplayType Mod 100
                    Case 11
                        If Not (mCategory = AtvDataType.adList) Then .xlCell.BorderAround(ColorIndex:=5)
                    Case 13
                        .xlCell.BorderAround(ColorIndex:=5)
                End Select
            End With
        ElseIf mApp.Status = 100 Then

            GetValueFromExcel(myCell)


        End If
        DisplayExcelGear(myCell)
    End Sub

    Public Sub AddToExcelCellsGearEx(ByVal sheetID As String, ByRef xlCell As Object, ByRef DisplayType As Short, ByRef Element As Short, Optional ByVal compositeUnitComment As String = "", Optional ByVal showValue As Boolean = True)
        ' Variant of AddToExcelCellsGear that writes the cell through DisplayExcel, and only when
        ' showValue is True.
        Dim myCell As clsExcelCell
        Dim ref As String
        Dim theRef As Object
        If mApp Is Nothing Then Exit Sub

        theRef = xlCell
        ref = sheetID _
      & Format(theRef.Column, "0000") _
      & Format(theRef.Row, "0000")
        theRef = Nothing
        myCell = mExcelGearCells.Item(ref)
        If Not myCell Is Nothing Then
            'remove the old one have the same coordinance as the 
            'new one, granted that the user can only have one scalar at the time
            mExcelGearCells.Remove(ref)
        End If
        myCell = mExcelGearCells.Add(xlCell, "", DisplayType, Element, 0, 0, ref, compositeUnitComment, Nothing)
        If mApp.Status = 200 Then
            With myCell
                Select Case DisplayType Mod 100
                    Case 11
                        If Not (mCategory = AtvDataType.adList) Then .xlCell.BorderAround(ColorIndex:=5)
                    Case 13
                        .xlCell.BorderAround(ColorIndex:=5)
                End Select
            End With
        ElseIf mApp.Status = 100 Then

            GetValueFromExcel(myCell)


        End If
        If Not (showValue) Then Exit Sub

        DisplayExcel(myCell)
    End Sub
    Public Sub RemoveRange(ByRef sKey As String) Implements ATVInterfacesVB.IATVScalar.RemoveRange

        ' The passed key carries four characters more than the stored key, and they are cut off
        ' before removal: a 14-character key removes the 10-character entry. Keys shorter than 8
        ' characters are ignored; RemoveRangeGear does the same for the second collection.
        If String.IsNullOrEmpty(sKey) OrElse sKey.Length < 8 Then
            Exit Sub
        End If
        Dim realKey As String = sKey.Substring(0, sKey.Length - 4)
        mExcelCells.Remove(realKey)
    End Sub
    Public Sub RemoveRangeGear(ByRef sKey As String) Implements ATVInterfacesVB.IATVScalar.RemoveRangeGear

        If String.IsNullOrEmpty(sKey) OrElse sKey.Length < 8 Then
            Exit Sub
        End If
        Dim realKey As String = sKey.Substring(0, sKey.Length - 4)
        mExcelGearCells.Remove(realKey)
    End Sub

    Public Sub ClearExcel()
        ' Only the first cell collection is disposed and replaced; gear cells stay bound.
        mExcelCells.Dispose()
        mExcelCells = Nothing
        mExcelCells = New clsExcelCells
    End Sub


    Public Sub RefreshExcel()
        Dim myCell As clsExcelCell
        ' Rewrites every bound cell of the first collection, provided there is an application that
        ' allows cell writes.
        If mApp Is Nothing Then Exit Sub
        If Not (mApp.EnableExcel) Then Exit Sub
        If mExcelCells.Count = 0 Then Exit Sub
        For Each myCell In mExcelCells.Values
            DisplayExcel(myCell)
        Next
    End Sub
    Public Sub RefreshExcelGear()
        Dim myCell As clsExcelCell
        Dim needToReprotectSheet As Boolean = True
        If mApp Is Nothing Then Exit Sub
        If mExcelGearCells.Count = 0 Then Exit Sub
        ' Locked sheets are unprotected for the writes and protected again afterwards; sheets that
        ' were not locked stay unprotected.
        If mApp.IsSheetsLocked Then
            mApp.UnProtectedSheets()
        Else
            needToReprotectSheet = False
        End If
        For Each myCell In mExcelGearCells.Values
            DisplayExcelGear(myCell)
        Next
        If needToReprotectSheet Then mApp.ProtectedSheets()
    End Sub
    Public Sub RefreshExcelGearEx()
        Dim myCell As clsExcelCell
        Dim needToReprotectSheet As Boolean = True
        ' Same as RefreshExcelGear but writes through DisplayExcel, matching cells bound with
        ' AddToExcelCellsGearEx.
        If mApp Is Nothing Then Exit Sub
        If mExcelGearCells.Count = 0 Then Exit Sub
        If mApp.IsSheetsLocked Then
            mApp.UnProtectedSheets()
        Else
            needToReprotectSheet = False
        End If
        For Each myCell In mExcelGearCells.Values
            DisplayExcel(myCell)
        Next
        If needToReprotectSheet Then mApp.ProtectedSheets()
    End Sub
    <ComVisible(False)> _
    Function GetValueByComment(ByVal nType As Integer) As List(Of String)

        ' currently support only 4 sub type values
        ' 11: Value with Unit for Excel
        ' 13: Value for 2d datasheet Excel
        ' 21: Value with Unit for Excel Plugin
        ' 23: Value for 2d datasheet Excel Plugin

        Dim strRetValue As String = String.Empty
        ' Only the last two digits of nType choose the content, so 111 and 11 behave alike. Lists
        ' give their text and vocabularies their label; for other categories type 21 trims numbers
        ' through TrimMe while 11 returns szValue. Types 13 and 23 give the raw value, any other
        ' type the unit of a physical quantity, and an empty result becomes Nothing rather than an
        ' empty list.
        Select Case (nType Mod 100)
            Case 11

                Select Case mCategory
                    Case AtvDataType.adList

                        strRetValue = Text
                    Case AtvDataType.adVocab

                        Dim strLabel As String
                        strLabel = mApp.GetLabel(szValue)
                        strRetValue = strLabel

                    Case Else

                        strRetValue = szValue
                End Select
            Case 13
                strRetValue = szValue

            Case 21
                Select Case mCategory
                    Case AtvDataType.adList

                        strRetValue = Text
                    Case AtvDataType.adVocab

                        Dim strLabel As String
                        strLabel = mApp.GetLabel(szValue)
                        strRetValue = strLabel

                    Case Else

                        strRetValue = TrimMe()
                End Select

            Case 23
                strRetValue = szValue
            Case Else
                If (mCategory = AtvDataType.adPQ) Then
                    strRetValue = mUom
                End If

        End Select

        If (Not String.IsNullOrEmpty(strRetValue)) Then
            Dim listRetValue As New List(Of String)
            listRetValue.Add(strRetValue)
            Return listRetValue
        Else
            Return Nothing
        End If


    End Function

    Private Sub DisplayExcel(ByRef myCell As clsExcelCell)
        ' Writes the content chosen by the cell's display type with the same mapping as
        ' GetValueByComment; numeric strings are written as Double so the cell holds a number.
        ' EnableExcelChange is off during the write and comes back on only after DoEvents has
        ' processed pending messages.
        mApp.EnableExcelChange = False
        With myCell
            Select Case (.DisplayType Mod 100)
                Case 11
                    Select Case mCategory
                        Case AtvDataType.adList
                            .xlCell.Value = Text
                        Case AtvDataType.adVocab
                            .xlCell.Value = mApp.GetLabel(szValue)
                        Case Else
                            Dim tempVal As Double
                            If IsNum(szValue) Then
                                tempVal = CDbl(szValue)
                                .xlCell.Value = tempVal
                            Else
                                .xlCell.Value = szValue
                            End If
                    End Select
                Case 13
                    .xlCell.Value = szValue

                Case 21
                    Select Case mCategory
                        Case AtvDataType.adList
                            .xlCell.Value = Text
                        Case AtvDataType.adVocab
                            .xlCell.Value = mApp.GetLabel(szValue)
                        Case Else
                            Dim trimmed As String
                            trimmed = TrimMe()
                            Dim tempVal As Double
                            If IsNum(trimmed) Then
                                tempVal = CDbl(trimmed)
                                .xlCell.Value = tempVal
                            Else
                                .xlCell.Value = trimmed
                            End If
                    End Select

                Case 23
                    .xlCell.Value = szValue

                Case Else
                    If mCategory = AtvDataType.adPQ Then
                        'the unit may be special character. we have replaced \_\ \_| |_/ joint. 
                        .xlCell.Value = SpecialCharacterHelper.ReplaceUnitSpecialCode(mUom, False)
                    End If

            End Select
        End With
        System.Windows.Forms.Application.DoEvents()
        mApp.EnableExcelChange = True
    End Sub
    Private Sub DisplayExcelGear(ByRef myCell As clsExcelCell)
        ' Counterpart for the second collection: writes StringValue only when the text differs, so
        ' unchanged cells are not rewritten, and numbers go in as their text rather than as
        ' Double; type 13 writes Value unconditionally.
        mApp.EnableExcelChange = False
        With myCell
            Select Case (.DisplayType Mod 100)
                Case 11
                    Select Case mCategory
                        Case AtvDataType.adList

                            If Not (.xlCell.StringValue = Text) Then
                                .xlCell.StringValue = Text
                            End If
                        Case AtvDataType.adVocab

                            Dim str1 As String = mApp.GetLabel(szValue)
                            If Not (.xlCell.StringValue = str1) Then
                                .xlCell.StringValue = str1
                            End If

                        Case Else
                            Dim tempVal As Double
                            If IsNum(szValue) Then

                                tempVal = CDbl(szValue)
                                If Not (.xlCell.StringValue = szValue) Then
                                    .xlCell.StringValue = szValue
                                End If
                            Else

                                If Not (.xlCell.StringValue = szValue) Then
                                    .xlCell.StringValue = szValue
                                End If
                            End If
                    End Select
                Case 13
                    .xlCell.Value = szValue

                Case 21
                    Select Case mCategory
                        Case AtvDataType.adList
                            If Not .xlCell.StringValue = Text Then
                                .xlCell.StringValue = Text
                            End If
                        Case AtvDataType.adVocab
                            Dim strValue As String
                            strValue = mApp.GetLabel(szValue)
                            If Not (.xlCell.StringValue = strValue) Then
                                .xlCell.StringValue = strValue
                            End If
                        Case Else

                            Dim trimmed As String
                            trimmed = TrimMe()
                            Dim tempVal As Double
                            If IsNum(trimmed) Then

                                tempVal = CDbl(trimmed)
                                If Not (.xlCell.StringValue = trimmed) Then
                                    .xlCell.StringValue = trimmed
                                End If
                            Else

                                If Not (.xlCell.StringValue = trimmed) Then
                                    .xlCell.StringValue = trimmed
                                End If
                            End If
                    End Select

                Case 23
                    If Not .xlCell.StringValue = szValue Then
                        .xlCell.StringValue = szValue
                    End If
                Case Else
                    If mCategory = AtvDataType.adPQ Then

                        If Not .xlCell.StringValue = mUom Then
                            .xlCell.StringValue = mUom
                        End If
                    End If
            End Select
        End With
        System.Windows.Forms.Application.DoEvents()
        mApp.EnableExcelChange = True
    End Sub
    Private Sub GetValueFromExcel(ByRef myCell As clsExcelCell)
        With myCell
            ' Reads cell content back into the scalar: value cells through szValue, which sets the
            ' source and derives the SI copy, and unit cells of type 12 through the Uom setter
            ' after special unit codes are mapped back. List and vocabulary scalars are not read
            ' from type-11 cells.
            Select Case (.DisplayType Mod 100)
                Case 11
                    Select Case mCategory
                        Case AtvDataType.adList, AtvDataType.adVocab

                        Case Else
                            szValue = .xlCell.Value

                    End Select
                Case 13
                    szValue = .xlCell.Value

                Case 12
                    Uom = SpecialCharacterHelper.ReplaceUnitSpecialCode(.xlCell.Value, True)
            End Select
        End With
    End Sub

    Friend Sub SetPureSIString(ByVal vData As String)
        ' Writes the SI string only: no display update, no dirty flag and no status check.
        mInpPureSI = vData
    End Sub
    Function ClearControl() As Integer

        ' Empties display and list text, resets the source to default, clears attached controls
        ' and rechecks status; unlike Clear it leaves mInpPureSI as it was.
        mText = ""
        mInp = ""
        mSource = ATVInterfacesVB.ATVDataSource.adDefaultTor

        If Not mControl Is Nothing Then
            Call mControl.ClearControl()
        End If

        CheckStatus()

        If mApp.DoCheck = True Then
            If Not mControl Is Nothing Then Call mControl.SetAppDirty(mApp)
        End If

    End Function

End Class
