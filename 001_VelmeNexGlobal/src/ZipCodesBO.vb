' Maps rows of the dbo.ZipCodes table onto a business object. Typed properties read and write the
' columns of the current row. Shared lookup tables give the inherited business layer each column's
' name, database type, length and enum member. The shared constructor builds those tables and the
' property descriptors once for the type, and every instance constructor then runs component setup
' and wires the rule and default-value handlers. FillByZipCode loads rows for one zip code and
' country, joined to Province. The nested FieldDescriptor routes data-binding reads and writes
' through the typed properties by field enum.
Option Strict On
Option Explicit On

Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.DataManagement
Imports System.Data.SqlClient

''' <summary>
''' Serializable, so deserialization goes through the protected constructor taking
''' SerializationInfo, which repeats the component setup.
''' </summary>
<Serializable()> _
Public Class ZipCodesBO
	Inherits StrataFrame.Business.BusinessLayer
	
#Region " Component Designer generated code "
	
	'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
	
	''' <summary>
	''' The designer container is disposed only on an explicit Dispose (disposing True). The base
	''' Dispose runs in both cases, so it stays last and unconditional.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
        If Not (components Is Nothing) Then
            components.Dispose()
        End If
        End If
		MyBase.Dispose(disposing)
	End Sub
	
	'NOTE: The following procedure is required by the Component Designer
	'It can be modified using the Component Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerNonUserCode()> Private Sub InitializeComponent()
		Me.DataSourceKey = "VelmeNexGlobal"
	End Sub
	
#End Region
	
	''' <summary>
	''' Overridden only to hide the base property from the property grid and from designer
	''' serialization; get and set pass straight to the base.
	''' </summary>
	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overrides Property RequiredFields() As StrataFrame.Business.RequiredFieldsCollection
		Get
			Return MyBase.RequiredFields
		End Get
		Set(ByVal value As StrataFrame.Business.RequiredFieldsCollection)
			MyBase.RequiredFields = value
		End Set
	End Property
	
	''' <summary>
	''' Same pass-through as RequiredFields, hidden from the designer in the same way.
	''' </summary>
	<System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overrides Property ParentRelationship() As StrataFrame.Business.IBusinessParentRelationship
		Get
			Return MyBase.ParentRelationship
		End Get
		Set(ByVal value As StrataFrame.Business.IBusinessParentRelationship)
			MyBase.ParentRelationship = value
		End Set
	End Property

    ''' <summary>
    ''' Bracketed column list for the base layer's SQL. Its nine names and their order match
    ''' CreateTableSchema, _AllFieldsList and the ZipCodesBOFieldNames values, so a column added or
    ''' moved must change all four together.
    ''' </summary>
    Protected Overrides ReadOnly Property AllFieldNames() As String
        Get
            Return "[zip_pk]," & _
"[zip_Code]," & _
"[zip_AreaCode]," & _
"[zip_City]," & _
"[zip_State]," & _
"[zip_FIPS]," & _
"[zip_Type]," & _
"[zip_country_pk]," & _
"[zip_Street]"

        End Get
    End Property

    ''' <summary>
    ''' Returns the same string that InitializeComponent puts in DataSourceKey.
    ''' </summary>
    Public Overrides ReadOnly Property Database() As String
        Get
            Return "VelmeNexGlobal"
        End Get
    End Property

    ''' <summary>
    ''' The single key column is zip_pk. The shared array itself is returned, so a caller writing
    ''' into it changes the key list for every instance.
    ''' </summary>
    Public Overrides ReadOnly Property PrimaryKeyFields() As String()
        Get
            Return _PrimaryKeyFields
        End Get
    End Property

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "ZipCodes"
        End Get
    End Property

    Public Overrides ReadOnly Property TableSchema() As String
        Get
            Return "dbo"
        End Get
    End Property
    ''' <summary>
    ''' An upper bound of 8 gives nine columns, indexed as in ZipCodesBOFieldNames. zip_Type is an
    ''' Integer column here even though its property exposes ZipCodeTypes, so the table holds the
    ''' raw ordinal.
    ''' </summary>
    Protected Overrides Function CreateTableSchema() As Data.DataColumn()
        Dim columns(8) As Data.DataColumn
            columns(0) = New Data.DataColumn("zip_pk", GetType(Integer))
            columns(1) = New Data.DataColumn("zip_Code", GetType(String))
            columns(2) = New Data.DataColumn("zip_AreaCode", GetType(String))
            columns(3) = New Data.DataColumn("zip_City", GetType(String))
            columns(4) = New Data.DataColumn("zip_State", GetType(String))
            columns(5) = New Data.DataColumn("zip_FIPS", GetType(String))
            columns(6) = New Data.DataColumn("zip_Type", GetType(Integer))
            columns(7) = New Data.DataColumn("zip_country_pk", GetType(Integer))
            columns(8) = New Data.DataColumn("zip_Street", GetType(String))
        Return columns
    End Function

    ''' <summary>
    ''' Typed overloads let rules name a column through ZipCodesBOFieldNames instead of a string;
    ''' both forward unchanged to the base.
    ''' </summary>
    Protected Overloads Sub AddBrokenRule(ByVal Field As ZipCodesBOFieldNames, ByVal ErrorMessage As String)
        MyBase.AddBrokenRule(Field, ErrorMessage)
    End Sub
    Protected Overloads Sub AddBrokenRule(ByVal FieldName As String, ByVal ErrorMessage As String)
        MyBase.AddBrokenRule(FieldName, ErrorMessage)
    End Sub

    ''' <summary>
    ''' Same pairing as AddBrokenRule, but it passes a message key rather than message text to the
    ''' base.
    ''' </summary>
    Protected Overloads Sub AddBrokenRuleByKey(ByVal Field As ZipCodesBOFieldNames,ByVal ErrorMessageKey As String)
        MyBase.AddBrokenRuleByKey(Field, ErrorMessageKey)
    End Sub
    Protected Overloads Sub AddBrokenRuleByKey(ByVal FieldName As String, ByVal ErrorMessageKey As String)
        MyBase.AddBrokenRuleByKey(FieldName, ErrorMessageKey)
    End Sub
    ''' <summary>
    ''' This and the lookup properties below return shared objects filled once in the shared
    ''' constructor and keyed by column name, so every instance sees the same collections.
    ''' </summary>
    Public Overrides ReadOnly Property AllFieldsList() As System.Collections.Generic.List(Of String)
        Get
            Return _AllFieldsList
        End Get
    End Property

    Public Overrides ReadOnly Property FieldDbTypes() As System.Collections.Generic.Dictionary(Of String, Data.DbType)
        Get
            Return _FieldDbTypes
        End Get
    End Property

    Public Overrides ReadOnly Property FieldEnums() As StrataFrame.Business.BusinessLayerFieldEnumDictionary
        Get
            Return _FieldEnums
        End Get
    End Property
    Public Overrides ReadOnly Property FieldLengths() As System.Collections.Generic.Dictionary(Of String, Integer)
        Get
            Return _FieldLengths
        End Get
    End Property
    Public Overrides ReadOnly Property FieldNativeDbTypes() As System.Collections.Generic.Dictionary(Of String, Integer)
        Get
            Return _FieldNativeDbTypes
        End Get
    End Property
    ''' <summary>
    ''' Returns the dictionary the shared constructor creates with no entries, so a lookup by any
    ''' column name finds no permission key.
    ''' </summary>
    Public Overrides ReadOnly Property FieldPermissionKeys() As System.Collections.Generic.Dictionary(Of String, String)
        Get
            Return _FieldPermissionKeys
        End Get
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("Primary Key"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_pk() As Integer
        Get
            ' Reads from the current row; a DBNull in the column makes the Integer cast throw
            ' InvalidCastException.
            Return CType(Me.CurrentRow("zip_pk"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me.CurrentRow("zip_pk") = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("Zip Code"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_Code() As String
        Get
            ' String columns are cast the same way. DBNull is not turned into Nothing, so reading
            ' a null column throws.
            Return CType(Me.CurrentRow("zip_Code"), String)
        End Get
        Set(ByVal value As String)
            Me.CurrentRow("zip_Code") = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("Phone Area Code"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_AreaCode() As String
        Get
            Return CType(Me.CurrentRow("zip_AreaCode"), String)
        End Get
        Set(ByVal value As String)
            Me.CurrentRow("zip_AreaCode") = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("City"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_City() As String
        Get
            Return CType(Me.CurrentRow("zip_City"), String)
        End Get
        Set(ByVal value As String)
            Me.CurrentRow("zip_City") = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("State Abbreviation"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_State() As String
        Get
            Return CType(Me.CurrentRow("zip_State"), String)
        End Get
        Set(ByVal value As String)
            Me.CurrentRow("zip_State") = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("FIPS code"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_FIPS() As String
        Get
            Return CType(Me.CurrentRow("zip_FIPS"), String)
        End Get
        Set(ByVal value As String)
            Me.CurrentRow("zip_FIPS") = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("Zip Code Type"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_Type() As ZipCodeTypes
        Get
            ' The stored Integer is cast to the enum without a range check: 2 reads as
            ' LargeCorporation, and 7 comes back as an undefined ZipCodeTypes value rather than an
            ' error.
            Return CType(Me.CurrentRow("zip_Type"), ZipCodeTypes)
        End Get
        Set(ByVal value As ZipCodeTypes)
            Me.CurrentRow("zip_Type") = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("Country"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_country_pk() As Integer
        Get
            ' Country key that FillByZipCode uses to narrow its lookup.
            Return CType(Me.CurrentRow("zip_country_pk"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me.CurrentRow("zip_country_pk") = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
    StrataFrame.UI.Windows.Forms.BusinessFieldDisplayInEditor(), _
    System.ComponentModel.Description("Street"), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property zip_Street() As String
        Get
            Return CType(Me.CurrentRow("zip_Street"), String)
        End Get
        Set(ByVal value As String)
            Me.CurrentRow("zip_Street") = value
        End Set
    End Property

    ''' <summary>
    ''' Tells the base which enum lists this class's fields. The same enum keys _FieldEnums,
    ''' FieldDescriptor and the security event arguments.
    ''' </summary>
    Public Overrides Function GetFieldEnumType() As System.Type
        Return GetType(ZipCodesBOFieldNames)
    End Function
    ''' <summary>
    ''' Builds the generic argument type that OnCheckFieldSecurity later DirectCasts; if this
    ''' returned any other type, that cast would throw.
    ''' </summary>
    Protected Overrides Function CreateNewFieldSecurityEventArgs(ByVal Field As System.Enum, ByVal CustomField As String, ByVal PermissionKey As String, ByVal Perm As StrataFrame.Security.PermissionInfo) As StrataFrame.Business.CheckFieldSecurityEventArgsBase
        Return New StrataFrame.Business.CheckFieldSecurityEventArgs(Of ZipCodesBOFieldNames)(Field, CustomField, PermissionKey, Perm)
    End Function

    ''' <summary>
    ''' Shadows the base event with one typed on ZipCodesBOFieldNames, so handlers receive the field
    ''' as this class's enum.
    ''' </summary>
    Public Shadows Event CheckFieldSecurity(ByVal sender As Object, ByVal e As StrataFrame.Business.CheckFieldSecurityEventArgs(Of ZipCodesBOFieldNames))

    Protected Overrides Sub OnCheckFieldSecurity(ByVal e As StrataFrame.Business.CheckFieldSecurityEventArgsBase)
       ' Relies on e having been built by CreateNewFieldSecurityEventArgs; an argument of any
       ' other type makes the DirectCast throw InvalidCastException.
       RaiseEvent CheckFieldSecurity(Me, DirectCast(e, StrataFrame.Business.CheckFieldSecurityEventArgs(Of ZipCodesBOFieldNames)))
    End Sub


   
    ''' <summary>
    ''' Shared field initializers run before the shared constructor body, so the key array exists
    ''' before any lookup is built.
    ''' </summary>
    Private Shared _PrimaryKeyFields() As String = New String() {"zip_pk"}
    ''' <summary>
    ''' The lookups below are shared by all instances and stay Nothing until the shared constructor
    ''' fills them.
    ''' </summary>
    Private Shared _AllFieldsList As System.Collections.Generic.List(Of String)
    Private Shared _FieldDbTypes As System.Collections.Generic.Dictionary(Of String, Data.DbType)
    Private Shared _FieldEnums As StrataFrame.Business.BusinessLayerFieldEnumDictionary
    Private Shared _FieldLengths As System.Collections.Generic.Dictionary(Of String, Integer)
    Private Shared _FieldNativeDbTypes As System.Collections.Generic.Dictionary(Of String, Integer)
    Private Shared _FieldPermissionKeys As System.Collections.Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Runs once for the type, before the first instance is created or any shared member is used. A
    ''' duplicate key in any Add call would throw a TypeInitializationException and leave the type
    ''' unusable.
    ''' </summary>
    Shared Sub New()
      
        ' Create new PropertyDescriptor Collection 
        ' and add already-created property descriptors
        ' to it.
        _PropertyDescriptors = New StrataFrame.Business.PropertyDescriptorDictionary(14) ' 9 fields * 1.5
        
        ' Descriptors use the property types, so zip_Type registers ZipCodeTypes while its DbType
        ' and schema column say Int32.
        _PropertyDescriptors.Add("zip_pk", New FieldDescriptor(ZipCodesBOFieldNames.zip_pk, GetType(Integer)))
        _PropertyDescriptors.Add("zip_Code", New FieldDescriptor(ZipCodesBOFieldNames.zip_Code, GetType(String)))
        _PropertyDescriptors.Add("zip_AreaCode", New FieldDescriptor(ZipCodesBOFieldNames.zip_AreaCode, GetType(String)))
        _PropertyDescriptors.Add("zip_City", New FieldDescriptor(ZipCodesBOFieldNames.zip_City, GetType(String)))
        _PropertyDescriptors.Add("zip_State", New FieldDescriptor(ZipCodesBOFieldNames.zip_State, GetType(String)))
        _PropertyDescriptors.Add("zip_FIPS", New FieldDescriptor(ZipCodesBOFieldNames.zip_FIPS, GetType(String)))
        _PropertyDescriptors.Add("zip_Type", New FieldDescriptor(ZipCodesBOFieldNames.zip_Type, GetType(ZipCodeTypes)))
        _PropertyDescriptors.Add("zip_country_pk", New FieldDescriptor(ZipCodesBOFieldNames.zip_country_pk, GetType(Integer)))
        _PropertyDescriptors.Add("zip_Street", New FieldDescriptor(ZipCodesBOFieldNames.zip_Street, GetType(String)))


        ' Capacity 9 matches the column count, and the order follows the schema.
        _AllFieldsList = New System.Collections.Generic.List(Of String)(9) ' 9 elements in this dictionary.
            _AllFieldsList.Add("zip_pk")
            _AllFieldsList.Add("zip_Code")
            _AllFieldsList.Add("zip_AreaCode")
            _AllFieldsList.Add("zip_City")
            _AllFieldsList.Add("zip_State")
            _AllFieldsList.Add("zip_FIPS")
            _AllFieldsList.Add("zip_Type")
            _AllFieldsList.Add("zip_country_pk")
            _AllFieldsList.Add("zip_Street")
        
        _FieldDbTypes = New System.Collections.Generic.Dictionary(Of String, Data.DbType)(9) ' 9 elements in this dictionary.
            _FieldDbTypes.Add("zip_pk",Data.DbType.Int32)
            ' AnsiString is used for the VarChar columns and String for zip_Street, matching the
            ' VarChar and NVarChar native types set further down.
            _FieldDbTypes.Add("zip_Code",Data.DbType.AnsiString)
            _FieldDbTypes.Add("zip_AreaCode",Data.DbType.AnsiString)
            _FieldDbTypes.Add("zip_City",Data.DbType.AnsiString)
            _FieldDbTypes.Add("zip_State",Data.DbType.AnsiString)
            _FieldDbTypes.Add("zip_FIPS",Data.DbType.AnsiString)
            _FieldDbTypes.Add("zip_Type",Data.DbType.Int32)
            _FieldDbTypes.Add("zip_country_pk",Data.DbType.Int32)
            _FieldDbTypes.Add("zip_Street",Data.DbType.String)
        
        ' Capacity 10, one more than the other lookups, because CUSTOM_FIELD is added alongside
        ' the nine columns.
        _FieldEnums = New StrataFrame.Business.BusinessLayerFieldEnumDictionary(10) ' 10 elements in this dictionary.
            _FieldEnums.Add("zip_pk", ZipCodesBOFieldNames.zip_pk)
            _FieldEnums.Add("zip_Code", ZipCodesBOFieldNames.zip_Code)
            _FieldEnums.Add("zip_AreaCode", ZipCodesBOFieldNames.zip_AreaCode)
            _FieldEnums.Add("zip_City", ZipCodesBOFieldNames.zip_City)
            _FieldEnums.Add("zip_State", ZipCodesBOFieldNames.zip_State)
            _FieldEnums.Add("zip_FIPS", ZipCodesBOFieldNames.zip_FIPS)
            _FieldEnums.Add("zip_Type", ZipCodesBOFieldNames.zip_Type)
            _FieldEnums.Add("zip_country_pk", ZipCodesBOFieldNames.zip_country_pk)
            _FieldEnums.Add("zip_Street", ZipCodesBOFieldNames.zip_Street)
            _FieldEnums.Add("CUSTOM_FIELD", ZipCodesBOFieldNames.CUSTOM_FIELD)
        
        _FieldLengths = New System.Collections.Generic.Dictionary(Of String, Integer)(9) ' 9 elements in this dictionary.
            ' Integer columns record 4, their size in bytes. String columns record their maximum
            ' lengths, for example 2 for zip_State and 70 for zip_Street.
            _FieldLengths.Add("zip_pk",4)
            _FieldLengths.Add("zip_Code",10)
            _FieldLengths.Add("zip_AreaCode",3)
            _FieldLengths.Add("zip_City",50)
            _FieldLengths.Add("zip_State",2)
            _FieldLengths.Add("zip_FIPS",10)
            _FieldLengths.Add("zip_Type",4)
            _FieldLengths.Add("zip_country_pk",4)
            _FieldLengths.Add("zip_Street",70)
        
        _FieldNativeDbTypes = New System.Collections.Generic.Dictionary(Of String, Integer)(9) ' 9 elements in this dictionary.
            ' Values are stored as Integer, so each SqlDbType goes through CInt: Int for the
            ' numeric columns, and VarChar for the strings except NVarChar for zip_Street.
            _FieldNativeDbTypes.Add("zip_pk",CInt(SqlDbType.Int))
            _FieldNativeDbTypes.Add("zip_Code",CInt(SqlDbType.VarChar))
            _FieldNativeDbTypes.Add("zip_AreaCode",CInt(SqlDbType.VarChar))
            _FieldNativeDbTypes.Add("zip_City",CInt(SqlDbType.VarChar))
            _FieldNativeDbTypes.Add("zip_State",CInt(SqlDbType.VarChar))
            _FieldNativeDbTypes.Add("zip_FIPS",CInt(SqlDbType.VarChar))
            _FieldNativeDbTypes.Add("zip_Type",CInt(SqlDbType.Int))
            _FieldNativeDbTypes.Add("zip_country_pk",CInt(SqlDbType.Int))
            _FieldNativeDbTypes.Add("zip_Street",CInt(SqlDbType.NVarChar))
        
        _FieldPermissionKeys = New System.Collections.Generic.Dictionary(Of String, String)(9) ' 9 elements in this dictionary.
        
    End Sub
	
    ''' <summary>
    ''' Starts False and flips to True on the first read of AreCustomDescriptorsEvaluated.
    ''' </summary>
    Private Shared _AreCustomDescriptorsEvaluated As Boolean = False

    ''' <summary>
    ''' The getter has a side effect. The first read anywhere in the type returns False and sets the
    ''' shared flag, and every later read from any instance returns True, so callers see False
    ''' exactly once per type.
    ''' </summary>
    Protected Overrides ReadOnly Property AreCustomDescriptorsEvaluated() As Boolean
        Get
            Dim val As Boolean = _AreCustomDescriptorsEvaluated
            _AreCustomDescriptorsEvaluated = True
            Return val
        End Get
    End Property


    ''' <summary>
    ''' Filled in the shared constructor with nine FieldDescriptor entries; 9 times 1.5 is 13.5,
    ''' rounded up to a capacity of 14.
    ''' </summary>
    Private Shared _PropertyDescriptors As StrataFrame.Business.PropertyDescriptorDictionary
    Protected Overrides ReadOnly Property PropertyDescriptors() As StrataFrame.Business.PropertyDescriptorDictionary
        Get
            Return _PropertyDescriptors
        End Get
    End Property


	''' <summary>
	''' Each constructor calls AddHandlers exactly once; calling it twice would attach each handler
	''' twice and run it twice per event.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		
		'This call is required by the Component Designer.
		InitializeComponent()
			
		'Add any initialization after the InitializeComponent() call
		AddHandlers()
	End Sub
	
	''' <summary>
	''' Adds itself to the designer's container first, so a Nothing Container throws
	''' NullReferenceException before any other setup.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New(ByVal Container As System.ComponentModel.IContainer)
		MyBase.New()
		
		'Required for Windows.Forms Class Composition Designer support
		Container.Add(Me)
		
		'This call is required by the Component Designer.
		InitializeComponent()
		
		'Add any initialization after the InitializeComponent() call
		AddHandlers()
	End Sub

    ''' <summary>
    ''' Deserialization constructor: the base restores state from info, then the same setup as the
    ''' public constructors runs, so a deserialized object also gets its data source key and
    ''' handlers.
    ''' </summary>
    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        InitializeComponent()

        AddHandlers()

    End Sub

    ''' <summary>
    ''' Hooks the two base-layer events to the private handlers below.
    ''' </summary>
    Private Sub AddHandlers()
        AddHandler CheckRulesOnCurrentRow, AddressOf ZipCodesBO_CheckRulesOnCurrentRow
        AddHandler SetDefaultValues, AddressOf ZipCodesBO_SetDefaultValues
    End Sub

    ''' <summary>
    ''' Handler for CheckRulesOnCurrentRow. Checks added here report failures through AddBrokenRule
    ''' or AddBrokenRuleByKey; as written it adds none.
    ''' </summary>
    Private Sub ZipCodesBO_CheckRulesOnCurrentRow(ByVal e As VelmeNex.StrataFrame.Business.CheckRulesEventArgs)

    End Sub

    ''' <summary>
    ''' Handler for SetDefaultValues; as written it assigns no column values.
    ''' </summary>
    Private Sub ZipCodesBO_SetDefaultValues()

    End Sub


    ''' <summary>
    ''' Loads zip codes that match both the code and the country key. The inner join drops any zip
    ''' whose zip_State has no Province row with that pv_code, and a zip row repeats once for each
    ''' matching Province row.
    ''' </summary>
    Public Sub FillByZipCode(ByVal ZipCode As String, ByVal country As Integer)
        ' ZC.* plus pv_pk and pv_ct_pk returns more columns than CreateTableSchema defines.
        Dim sqlCom As New SqlClient.SqlCommand("SELECT ZC.*, PV.pv_pk, PV.pv_ct_pk FROM ZipCodes AS ZC INNER JOIN Province AS PV ON ZC.zip_State = PV.pv_code WHERE zip_Code=@zip_Code AND zip_country_pk = @country")
        ' AddWithValue would infer NVarChar from a .NET String; setting VarChar here matches the
        ' column's native type.
        sqlCom.Parameters.AddWithValue("@zip_Code", ZipCode).SqlDbType = SqlDbType.VarChar
        sqlCom.Parameters.AddWithValue("@country", country).SqlDbType = SqlDbType.Int
        FillDataTable(sqlCom)
    End Sub

    ''' <summary>
    ''' One descriptor per column, letting data binding read and write a ZipCodesBO through its
    ''' typed properties, selected by field enum.
    ''' </summary>
    Private Class FieldDescriptor
        Inherits StrataFrame.Business.FieldPropertyDescriptor(Of ZipCodesBOFieldNames)

        Private Shared _ComponentType As System.Type = GetType(ZipCodesBO)

        Public Sub New(ByVal field As ZipCodesBOFieldNames, ByVal fieldType As System.Type)
            MyBase.New(field, fieldType)
        End Sub

        ''' <summary>
        ''' Dispatches on the field enum. component must be a ZipCodesBO or the cast throws, and
        ''' CUSTOM_FIELD or any value outside the nine columns reaches Case Else.
        ''' </summary>
        Public Overrides Function GetValue(ByVal component As Object) As Object
            Select Case MyBase.Field
                Case ZipCodesBOFieldNames.zip_pk
                    Return CType(component, ZipCodesBO).zip_pk
                Case ZipCodesBOFieldNames.zip_Code
                    Return CType(component, ZipCodesBO).zip_Code
                Case ZipCodesBOFieldNames.zip_AreaCode
                    Return CType(component, ZipCodesBO).zip_AreaCode
                Case ZipCodesBOFieldNames.zip_City
                    Return CType(component, ZipCodesBO).zip_City
                Case ZipCodesBOFieldNames.zip_State
                    Return CType(component, ZipCodesBO).zip_State
                Case ZipCodesBOFieldNames.zip_FIPS
                    Return CType(component, ZipCodesBO).zip_FIPS
                Case ZipCodesBOFieldNames.zip_Type
                    Return CType(component, ZipCodesBO).zip_Type
                Case ZipCodesBOFieldNames.zip_country_pk
                    Return CType(component, ZipCodesBO).zip_country_pk
                Case ZipCodesBOFieldNames.zip_Street
                    Return CType(component, ZipCodesBO).zip_Street
                Case Else
                    Throw New StrataFrame.Business.BusinessLayerException("Field not supported.")
            End Select
        End Function

        ''' <summary>
        ''' Mirrors GetValue. CType of Nothing gives 0 for Integer fields and Nothing for strings,
        ''' and a value of an unconvertible type throws InvalidCastException.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            Select Case MyBase.Field
                Case ZipCodesBOFieldNames.zip_pk
                    CType(component, ZipCodesBO).zip_pk = CType(value, Integer)
                Case ZipCodesBOFieldNames.zip_Code
                    CType(component, ZipCodesBO).zip_Code = CType(value, String)
                Case ZipCodesBOFieldNames.zip_AreaCode
                    CType(component, ZipCodesBO).zip_AreaCode = CType(value, String)
                Case ZipCodesBOFieldNames.zip_City
                    CType(component, ZipCodesBO).zip_City = CType(value, String)
                Case ZipCodesBOFieldNames.zip_State
                    CType(component, ZipCodesBO).zip_State = CType(value, String)
                Case ZipCodesBOFieldNames.zip_FIPS
                    CType(component, ZipCodesBO).zip_FIPS = CType(value, String)
                Case ZipCodesBOFieldNames.zip_Type
                    ' An Integer value such as 3 converts to ZipCodeTypes.Military, and a Nothing
                    ' value becomes Normal (0).
                    CType(component, ZipCodesBO).zip_Type = CType(value, ZipCodeTypes)
                Case ZipCodesBOFieldNames.zip_country_pk
                    CType(component, ZipCodesBO).zip_country_pk = CType(value, Integer)
                Case ZipCodesBOFieldNames.zip_Street
                    CType(component, ZipCodesBO).zip_Street = CType(value, String)
                Case Else
                    Throw New StrataFrame.Business.BusinessLayerException("Field not supported.")
            End Select
        End Sub

        ''' <summary>
        ''' Returns the shared ZipCodesBO type set once for every descriptor.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentType() As System.Type
            Get
                Return _ComponentType
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Values 0 to 8 follow the schema's column order. CUSTOM_FIELD (9) has no column; it is
    ''' registered in _FieldEnums, but FieldDescriptor rejects it.
    ''' </summary>
    Public Enum ZipCodesBOFieldNames As Integer
        zip_pk = 0
        zip_Code = 1
        zip_AreaCode = 2
        zip_City = 3
        zip_State = 4
        zip_FIPS = 5
        zip_Type = 6
        zip_country_pk = 7
        zip_Street = 8
        CUSTOM_FIELD = 9
    End Enum

End Class
