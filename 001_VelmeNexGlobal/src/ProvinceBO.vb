' Maps the Province table onto a data-bound business object whose typed properties read and write
' the five columns of the base class's current row. A shared constructor runs once and fills the
' per-type metadata: field list, DbType and SqlDbType maps, lengths, enum lookup and property
' descriptors. The base class reads that metadata through the overridden read-only properties.
' Every constructor path runs InitializeComponent, which links pv_ct_pk to the country object's
' ct_pk. Lookup helpers send single-value SQL queries through the base ExecuteScalar to translate
' between keys, names and codes.
Imports System.Data.SqlClient

Imports VelmeNex.StrataFrame.Business
Imports VelmeNex.StrataFrame.UI.Windows.Forms
Imports VelmeNex.StrataFrame.Security

''' <summary>
''' Serializable works together with the protected deserialization constructor further down, which
''' rebuilds the designer settings after the base restores the data.
''' </summary>
<Serializable()> _
Public Class ProvinceBO
    Inherits BusinessLayer

#Region "Member variables"
    ''' <summary>
    ''' Each member name is spelled exactly like its column, and the shared dictionaries,
    ''' AllFieldNames and CreateTableSchema use the same strings, so renaming a column means
    ''' renaming it in all of them.
    ''' </summary>
    Public Enum ProvinceBOFieldNames
        pv_pk
        pv_ct_pk
        pv_name
        pv_code
        pv_created
        ''' <summary>
        ''' CUSTOM_FIELD has no column and appears only in FieldEnums; FieldDescriptor rejects it
        ''' through its Case Else branch.
        ''' </summary>
        CUSTOM_FIELD
    End Enum

#End Region

#Region "Windows Form Designer generated code "
    ''' <summary>
    ''' InitializeComponent sets the data source key and the parent relationship, so instances built
    ''' here are tied to the country object through pv_ct_pk.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Child components are released only on explicit disposal; the base Dispose runs in both
        ' cases.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> Private Sub InitializeComponent()
        Me.DataSourceKey = "VelmeNexGlobal"

        Dim ParentRelationship As New BusinessParentRelationship()
        ParentRelationship.ForeignKeyField = New String() {"pv_ct_pk"}
        ParentRelationship.ParentBusinessObjectType = "VelmeNex.Global.CountryBO"
        ParentRelationship.ParentPrimaryKeyField = New String() {"ct_pk"}
        Me.ParentRelationship = ParentRelationship

    End Sub

    ''' <summary>
    ''' The object adds itself to the container before it is configured, so the container can
    ''' dispose it along with its other components.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyBase.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Hidden from the property grid and from designer serialization, so the designer writes no
    ''' code for it; both accessors pass straight through to the base.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property RequiredFields() As RequiredFieldsCollection
        Get
            Return MyBase.RequiredFields
        End Get
        Set(ByVal value As RequiredFieldsCollection)
            MyBase.RequiredFields = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden the same way because InitializeComponent assigns the relationship in code rather than
    ''' through designer-generated settings.
    ''' </summary>
    <System.ComponentModel.Browsable(False), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property ParentRelationship() As IBusinessParentRelationship
        Get
            Return MyBase.ParentRelationship
        End Get
        Set(ByVal value As IBusinessParentRelationship)
            MyBase.ParentRelationship = value
        End Set
    End Property

#End Region


#Region "Broken rules management (AddBrokenRule et.al.)"

#If Not OMIT_BROKENRULEMANAGEMENT Then

    ''' <summary>
    ''' The enum overload lets callers name a field with a compile-time check; the string overload
    ''' below covers names that are not in the enum.
    ''' </summary>
    Protected Overloads Sub AddBrokenRule(ByVal Field As ProvinceBOFieldNames, ByVal ErrorMessage As String)
        MyBase.AddBrokenRule(Field, ErrorMessage)
    End Sub

    Protected Overloads Sub AddBrokenRule( _
        ByVal FieldName As String, _
        ByVal ErrorMessage As String)

        MyBase.AddBrokenRule(FieldName, ErrorMessage)
    End Sub

    ''' <summary>
    ''' The ByKey variants pass a message key instead of message text; the base class works out the
    ''' text.
    ''' </summary>
    Protected Overloads Sub AddBrokenRuleByKey(ByVal Field As ProvinceBOFieldNames, ByVal ErrorMessageKey As String)
        MyBase.AddBrokenRuleByKey(Field, ErrorMessageKey)
    End Sub

    Protected Overloads Sub AddBrokenRuleByKey( _
        ByVal FieldName As String, _
        ByVal ErrorMessageKey As String)

        MyBase.AddBrokenRuleByKey(FieldName, ErrorMessageKey)
    End Sub
#End If

#End Region


#Region "Fields collection(s)"

    ''' <summary>
    ''' These shared collections are created once in Shared Sub New and returned by reference from
    ''' the properties below, so a change made through any instance is seen by every ProvinceBO.
    ''' </summary>
    Private Shared _AllFieldsList As List(Of String)
    Private Shared _FieldDbTypes As Dictionary(Of String, DbType)
    Private Shared _FieldEnums As BusinessLayerFieldEnumDictionary
    Private Shared _FieldLengths As Dictionary(Of String, Integer)
    Private Shared _FieldNativeDbTypes As Dictionary(Of String, Integer)
    Private Shared _FieldPermissionKeys As Dictionary(Of String, String)

    Public Overrides ReadOnly Property AllFieldsList() As List(Of String)
        Get
            Return _AllFieldsList
        End Get
    End Property

    Public Overrides ReadOnly Property FieldDbTypes() As Dictionary(Of String, DbType)
        Get
            Return _FieldDbTypes
        End Get
    End Property

    Public Overrides ReadOnly Property FieldEnums() As BusinessLayerFieldEnumDictionary
        Get
            Return _FieldEnums
        End Get
    End Property

    Public Overrides ReadOnly Property FieldLengths() As Dictionary(Of String, Integer)
        Get
            Return _FieldLengths
        End Get
    End Property

    Public Overrides ReadOnly Property FieldNativeDbTypes() As Dictionary(Of String, Integer)
        Get
            Return _FieldNativeDbTypes
        End Get
    End Property

    Public Overrides ReadOnly Property FieldPermissionKeys() As Dictionary(Of String, String)
        Get
            Return _FieldPermissionKeys
        End Get
    End Property

#End Region


#Region "IEnumerable Implementation"

#End Region

#Region "Primary key(s) collections"
    ''' <summary>
    ''' The key is the single pv_pk column.
    ''' </summary>
    Private Shared _PrimaryKeyFields As String() = New String() {"pv_pk"}


    Public Overrides ReadOnly Property PrimaryKeyFields() As String()
        Get
            Return _PrimaryKeyFields
        End Get
    End Property

#End Region


    Public Overrides ReadOnly Property Database() As String
        Get
            Return "VelmeNexGlobal"
        End Get
    End Property

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "Province"
        End Get
    End Property

    Public Overrides ReadOnly Property TableSchema() As String
        Get
            Return "dbo"
        End Get
    End Property

    ''' <summary>
    ''' A bracketed, comma-separated list in the same order as the enum and CreateTableSchema.
    ''' </summary>
    Protected Overrides ReadOnly Property AllFieldNames() As String
        Get
            Return "[pv_pk],[pv_ct_pk],[pv_name],[pv_code],[pv_created]"
        End Get
    End Property

    ''' <summary>
    ''' The column types must agree with the CType casts in the field properties and with
    ''' _FieldDbTypes; Date is the VB keyword for DateTime.
    ''' </summary>
    Protected Overrides Function CreateTableSchema() As System.Data.DataColumn()
        Return New DataColumn() { _
                                 New DataColumn("pv_pk", GetType(Integer)), _
                                 New DataColumn("pv_ct_pk", GetType(Integer)), _
                                 New DataColumn("pv_name", GetType(String)), _
                                 New DataColumn("pv_code", GetType(String)), _
                                 New DataColumn("pv_created", GetType(Date)) _
        }
    End Function


#Region "IBusinessLayer implementation"

#Region "Fields"

    <BusinessFieldDisplayInEditor(), _
        System.ComponentModel.Browsable(False), _
        System.ComponentModel.Description("Primary Key"), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property pv_pk() As Integer
        Get
            ' The getter casts the stored object directly, so a DBNull in the column makes the
            ' read throw instead of returning a default.
            Return CType(MyBase.CurrentRow.Item("pv_pk"), Integer)
        End Get
        Set(ByVal Value As Integer)
            MyBase.CurrentRow.Item("pv_pk") = Value
        End Set
    End Property
    <BusinessFieldDisplayInEditor(), _
        System.ComponentModel.Browsable(False), _
        System.ComponentModel.Description("Foreign Key"), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property pv_ct_pk() As Integer
        Get
            Return CType(MyBase.CurrentRow.Item("pv_ct_pk"), Integer)
        End Get
        Set(ByVal Value As Integer)
            MyBase.CurrentRow.Item("pv_ct_pk") = Value
        End Set
    End Property
    <BusinessFieldDisplayInEditor(), _
        System.ComponentModel.Browsable(False), _
        System.ComponentModel.Description("Province Name"), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property pv_name() As String
        Get
            ' As with the integer fields, the cast fails if the column holds DBNull rather than a
            ' string.
            Return CType(MyBase.CurrentRow.Item("pv_name"), String)
        End Get
        Set(ByVal Value As String)
            MyBase.CurrentRow.Item("pv_name") = Value
        End Set
    End Property
    <BusinessFieldDisplayInEditor(), _
        System.ComponentModel.Browsable(False), _
        System.ComponentModel.Description("Province Code or Abbreviation"), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property pv_code() As String
        Get
            Return CType(MyBase.CurrentRow.Item("pv_code"), String)
        End Get
        Set(ByVal Value As String)
            MyBase.CurrentRow.Item("pv_code") = Value
        End Set
    End Property
    <BusinessFieldDisplayInEditor(), _
        System.ComponentModel.Browsable(False), _
        System.ComponentModel.Description("Creation Time"), _
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property pv_created() As DateTime
        Get
            Return CType(MyBase.CurrentRow.Item("pv_created"), DateTime)
        End Get
        Set(ByVal Value As DateTime)
            MyBase.CurrentRow.Item("pv_created") = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns the Type object of the <see cref="System.Enum">Enum</see> that stores the field names.
    ''' </summary>
    ''' <returns>The Type object.</returns>
    Public Overrides Function GetFieldEnumType() As System.Type
        ' This is the enum that FieldEnums values and FieldDescriptor switch on.
        Return GetType(ProvinceBOFieldNames)
    End Function

#End Region

#Region "Security related code"

    ''' <summary>
    ''' The args are typed on ProvinceBOFieldNames, which is what allows the cast in
    ''' OnCheckFieldSecurity to succeed.
    ''' </summary>
    Protected Overrides Function CreateNewFieldSecurityEventArgs( _
        ByVal Field As [Enum], _
        ByVal CustomField As String, _
        ByVal PermissionKey As String, _
        ByVal Perm As VelmeNex.StrataFrame.Security.PermissionInfo) _
    As VelmeNex.StrataFrame.Business.CheckFieldSecurityEventArgsBase

        Return New CheckFieldSecurityEventArgs(Of ProvinceBOFieldNames)(Field, CustomField, PermissionKey, Perm)
    End Function

    ''' <summary>
    ''' Shadows hides the base event of the same name, so subscribers get args typed on this class's
    ''' field enum.
    ''' </summary>
    Public Shadows Event CheckFieldSecurity( _
        ByVal sender As Object, _
        ByVal e As CheckFieldSecurityEventArgs(Of ProvinceBOFieldNames))

    Protected Overrides Sub OnCheckFieldSecurity(ByVal e As CheckFieldSecurityEventArgsBase)
        ' The cast throws InvalidCastException if e is not a CheckFieldSecurityEventArgs(Of
        ' ProvinceBOFieldNames).
        RaiseEvent CheckFieldSecurity(Me, CType(e, CheckFieldSecurityEventArgs(Of ProvinceBOFieldNames)))
    End Sub

#End Region

#Region "Field descriptors/property descriptors"

    ''' <summary>
    ''' One descriptor is created per real field in the shared constructor; data binding reads and
    ''' writes through it instead of through reflection.
    ''' </summary>
    Private Class FieldDescriptor
        Inherits FieldPropertyDescriptor(Of ProvinceBOFieldNames)

        Private Shared _ComponentType As System.Type = GetType(ProvinceBO)

        Public Sub New(ByVal field As ProvinceBOFieldNames, ByVal fieldType As System.Type)
            MyBase.New(field, fieldType)
        End Sub

        ''' <summary>
        ''' The component must be a ProvinceBO or the cast throws. For example, the pv_code
        ''' descriptor returns that instance's pv_code string from its current row.
        ''' </summary>
        Public Overrides Function GetValue(ByVal component As Object) As Object
            Select Case MyBase.Field
                Case ProvinceBOFieldNames.pv_pk
                    Return CType(component, ProvinceBO).pv_pk
                Case ProvinceBOFieldNames.pv_ct_pk
                    Return CType(component, ProvinceBO).pv_ct_pk
                Case ProvinceBOFieldNames.pv_name
                    Return CType(component, ProvinceBO).pv_name
                Case ProvinceBOFieldNames.pv_code
                    Return CType(component, ProvinceBO).pv_code
                Case ProvinceBOFieldNames.pv_created
                    Return CType(component, ProvinceBO).pv_created
                Case Else
                    ' Reached only for CUSTOM_FIELD, the enum member that has no property.
                    Throw New BusinessLayerException("Field not supported.")
            End Select
        End Function

        ''' <summary>
        ''' The value is converted to the field's type under VB conversion rules; for example, a
        ''' string "12" sent to the pv_pk descriptor is stored as the integer 12.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            Select Case MyBase.Field
                Case ProvinceBOFieldNames.pv_pk
                    CType(component, ProvinceBO).pv_pk = CType(value, Integer)
                Case ProvinceBOFieldNames.pv_ct_pk
                    CType(component, ProvinceBO).pv_ct_pk = CType(value, Integer)
                Case ProvinceBOFieldNames.pv_name
                    CType(component, ProvinceBO).pv_name = CType(value, String)
                Case ProvinceBOFieldNames.pv_code
                    CType(component, ProvinceBO).pv_code = CType(value, String)
                Case ProvinceBOFieldNames.pv_created
                    CType(component, ProvinceBO).pv_created = CType(value, Date)
                Case Else
                    Throw New BusinessLayerException("Field not supported.")
            End Select
        End Sub

        Public Overrides ReadOnly Property ComponentType() As System.Type
            Get
                Return _ComponentType
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A single flag is shared by every instance of the type.
    ''' </summary>
    Private Shared _AreCustomDescriptorsEvaluated As Boolean = False

    ''' <summary>
    ''' Reading this property changes it: the first read returns False and sets the flag, and every
    ''' later read from any instance returns True. A debugger watch on it counts as a read.
    ''' </summary>
    Protected Overrides ReadOnly Property AreCustomDescriptorsEvaluated() As Boolean
        Get
            Dim Tmp As Boolean = _AreCustomDescriptorsEvaluated
            _AreCustomDescriptorsEvaluated = True
            Return Tmp
        End Get
    End Property

    ''' <summary>
    ''' The starting capacity is 10, but the shared constructor adds only five entries.
    ''' </summary>
    Private Shared _PropertyDescriptors As New PropertyDescriptorDictionary(10)

    Protected Overrides ReadOnly Property PropertyDescriptors() As PropertyDescriptorDictionary
        Get
            Return _PropertyDescriptors
        End Get
    End Property

    ''' <summary>
    ''' This runs once, before the type is first used. Shared field initializers run before this
    ''' body, so _PropertyDescriptors already exists when Add is called. Add throws on a duplicate
    ''' key, so each name may appear only once per collection.
    ''' </summary>
    Shared Sub New()
        _PropertyDescriptors.Add("pv_pk", New FieldDescriptor(ProvinceBOFieldNames.pv_pk, GetType(Integer)))
        _PropertyDescriptors.Add("pv_ct_pk", New FieldDescriptor(ProvinceBOFieldNames.pv_ct_pk, GetType(Integer)))
        _PropertyDescriptors.Add("pv_name", New FieldDescriptor(ProvinceBOFieldNames.pv_name, GetType(String)))
        _PropertyDescriptors.Add("pv_code", New FieldDescriptor(ProvinceBOFieldNames.pv_code, GetType(String)))
        _PropertyDescriptors.Add("pv_created", New FieldDescriptor(ProvinceBOFieldNames.pv_created, GetType(Date)))

        _AllFieldsList = New List(Of String)(5)
        _AllFieldsList.Add("pv_pk")
        _AllFieldsList.Add("pv_ct_pk")
        _AllFieldsList.Add("pv_name")
        _AllFieldsList.Add("pv_code")
        _AllFieldsList.Add("pv_created")

        ' Both varchar columns map to AnsiString, which agrees with the VarChar entries in
        ' _FieldNativeDbTypes.
        _FieldDbTypes = New Dictionary(Of String, DbType)(5)
        _FieldDbTypes.Add("pv_pk", DbType.Int32)
        _FieldDbTypes.Add("pv_ct_pk", DbType.Int32)
        _FieldDbTypes.Add("pv_name", DbType.AnsiString)
        _FieldDbTypes.Add("pv_code", DbType.AnsiString)
        _FieldDbTypes.Add("pv_created", DbType.DateTime)

        ' The capacity is 6 rather than 5 because this is the only collection that also holds
        ' CUSTOM_FIELD.
        _FieldEnums = New BusinessLayerFieldEnumDictionary(6)
        _FieldEnums.Add("pv_pk", ProvinceBOFieldNames.pv_pk)
        _FieldEnums.Add("pv_ct_pk", ProvinceBOFieldNames.pv_ct_pk)
        _FieldEnums.Add("pv_name", ProvinceBOFieldNames.pv_name)
        _FieldEnums.Add("pv_code", ProvinceBOFieldNames.pv_code)
        _FieldEnums.Add("pv_created", ProvinceBOFieldNames.pv_created)
        _FieldEnums.Add("CUSTOM_FIELD", ProvinceBOFieldNames.CUSTOM_FIELD)

        _FieldLengths = New Dictionary(Of String, Integer)(5)
        _FieldLengths.Add("pv_pk", 10)
        _FieldLengths.Add("pv_ct_pk", 10)
        ' The pv_name entry holds -1 and the pv_code entry holds 3; the base class receives these
        ' values unchanged.
        _FieldLengths.Add("pv_name", -1)
        _FieldLengths.Add("pv_code", 3)
        _FieldLengths.Add("pv_created", 10)

        _FieldNativeDbTypes = New Dictionary(Of String, Integer)(5)
        _FieldNativeDbTypes.Add("pv_pk", CInt(SqlDbType.Int))
        _FieldNativeDbTypes.Add("pv_ct_pk", CInt(SqlDbType.Int))
        _FieldNativeDbTypes.Add("pv_name", CInt(SqlDbType.VarChar))
        _FieldNativeDbTypes.Add("pv_code", CInt(SqlDbType.VarChar))
        _FieldNativeDbTypes.Add("pv_created", CInt(SqlDbType.DateTime))

        ' Created empty, so no field has a permission key in this class.
        _FieldPermissionKeys = New Dictionary(Of String, String)(5)
    End Sub

#End Region

#Region "Deserialization support"

#If Not OMIT_SERIALIZATION Then
    ''' <summary>
    ''' This constructor chain does not go through Sub New(), so InitializeComponent must run again
    ''' here to restore the data source key and parent relationship after the base has restored the
    ''' data.
    ''' </summary>
    Protected Sub New( _
        ByVal serializationInfo As System.Runtime.Serialization.SerializationInfo, _
        ByVal context As System.Runtime.Serialization.StreamingContext)

        MyBase.New(serializationInfo, context)
        InitializeComponent()
        AddHandlers()

    End Sub
#End If

#End Region

#Region "Additional methods"


    ''' <summary>
    ''' Called only from the deserialization constructor, and it has no statements.
    ''' </summary>
    Private Sub AddHandlers()

    End Sub

    ''' <summary>
    ''' Queries the Province table by its literal name with an Int-typed parameter, and passes the
    ''' scalar result through CStr.
    ''' </summary>
    Public Function GetProvinceAbbv(ByVal provincePk As Integer) As String
        Dim getProvinceCdSQL As New SqlClient.SqlCommand("SELECT pv_code FROM Province WHERE pv_pk = @pv_pk")
        getProvinceCdSQL.Parameters.AddWithValue("@pv_pk", provincePk).SqlDbType = SqlDbType.Int
        Return CStr(MyBase.ExecuteScalar(getProvinceCdSQL))
    End Function

    Public Function GetProvinceName(ByVal PrimaryKey As Integer) As String
        Dim getProvinceSQL As New SqlClient.SqlCommand
        Dim provinceName As String
        getProvinceSQL.CommandText = "SELECT pv_name FROM " & TableNameAndSchema & " WHERE " & PrimaryKeyField & "= @PKField"
        getProvinceSQL.Parameters.Add("@PKField", SqlDbType.Int)
        ' Index 0 refers to @PKField because it is the only parameter on the command.
        getProvinceSQL.Parameters(0).Value = PrimaryKey
        ' Any exception, from the query or from the string cast, turns into an empty string, so
        ' callers cannot tell a failure apart from an empty name.
        Try
            provinceName = CType(MyBase.ExecuteScalar(getProvinceSQL), String)
        Catch ex As Exception
            provinceName = ""
        End Try
        Return provinceName
    End Function


    ''' <summary>
    ''' Looks for an exact pv_name match. Unlike GetProvinceName there is no Try block, so query and
    ''' conversion errors reach the caller.
    ''' </summary>
    Public Function GetProvincePrimaryKey(ByVal ProvinceName As String) As Integer
        Dim getProvinceSQL As New SqlClient.SqlCommand

        getProvinceSQL.CommandText = "SELECT pv_pk FROM " & TableNameAndSchema & " WHERE pv_name = @pv_name"
        getProvinceSQL.Parameters.Add("@pv_name", SqlDbType.VarChar)
        getProvinceSQL.Parameters.Item("@pv_name").Value = ProvinceName
        Return CType(MyBase.ExecuteScalar(getProvinceSQL), Integer)
    End Function

    ''' <summary>
    ''' Passes 0 as the country key, which the overload below treats as no country filter.
    ''' </summary>
    Public Function GetProvincePrimaryKeyByCodeOrAbbv(ByVal CodeOrAbbreviation As String) As Integer
        Return GetProvincePrimaryKeyByCodeOrAbbv(CodeOrAbbreviation, 0)
    End Function

    Public Function GetProvincePrimaryKeyByCodeOrAbbv(ByVal CodeOrAbbreviation As String, ByVal countryPk As Integer) As Integer
        Dim getProvinceSQL As New SqlClient.SqlCommand
        ' With ("AB", 0) the query filters only on pv_code, so a code used in several countries
        ' can match more than one row; with ("AB", 7) it also requires pv_ct_pk = 7.
        If countryPk <> 0 Then
            getProvinceSQL.CommandText = "SELECT pv_pk FROM " & TableNameAndSchema & " WHERE pv_code = @pv_code AND pv_ct_pk = @countryPk"
            ' SqlClient binds parameters by name, so adding @countryPk before @pv_code does not
            ' affect the query.
            getProvinceSQL.Parameters.AddWithValue("@countryPk", countryPk).SqlDbType = SqlDbType.Int
        Else
            getProvinceSQL.CommandText = "SELECT pv_pk FROM " & TableNameAndSchema & " WHERE pv_code = @pv_code"
        End If
        getProvinceSQL.Parameters.AddWithValue("@pv_code", CodeOrAbbreviation).SqlDbType = SqlDbType.VarChar
        Return CType(MyBase.ExecuteScalar(getProvinceSQL), Integer)
    End Function


#End Region

#Region "Event handlers"

    ''' <summary>
    ''' Handles the base CheckRulesOnCurrentRow event; the body adds no broken rules, so this class
    ''' checks no field rules of its own here.
    ''' </summary>
    Private Sub ProvinceBO_CheckRulesOnCurrentRow(ByVal e As VelmeNex.StrataFrame.Business.CheckRulesEventArgs) Handles Me.CheckRulesOnCurrentRow

    End Sub

    ''' <summary>
    ''' Handles the base SetDefaultValues event; the body assigns nothing, so new rows get no
    ''' defaults from here, pv_created included.
    ''' </summary>
    Private Sub ProvinceBO_SetDefaultValues() Handles Me.SetDefaultValues

    End Sub

#End Region

End Class
