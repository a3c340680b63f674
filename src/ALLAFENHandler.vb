' Adds custom validation and load-time cleanup to an EDD format. When the framework hands over the
' format definition, AddDataHandlers keeps references to its tables and builds sorted lookup views
' over the reference tables found in the package. It also attaches column-change handlers that
' send each edited column to its ERR checks, and loads enumeration values from included XML
' schemas into small local tables. The constructor fills the limit-type list and the keyed cache
' tables, and AddDataHandlers must run before rows are edited or loaded, because the shown
' handlers use fields it sets, such as FormatDefinition and SampleResultRelation. After the
' Results table loads, AfterDataLoad remaps Characteristic_Name, moves free text out of
' Result_Text and refreshes the table.
Imports System.IO, System.Xml, EarthSoft.EDP
Imports EarthSoft.Common.IO
Imports ICSharpCode.SharpZipLib
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP.Checks
Imports EarthSoft.Common

Imports System.Windows.Forms

''' <summary>
''' Custom Format handler for the various QUABEVIK WQX .EED databases
''' Including the ALLAFEN, ALLAFEN_DEW and ALLAFEN_BIO.
''' </summary>
''' <remarks></remarks>
Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Set once in AddDataHandlers; AfterDataLoad reaches the package's reference tables through
    ''' it, so it must not be used before that call.
    ''' </summary>
    Dim FormatDefinition As EddFormatDefinition
    ''' <summary>
    ''' Logger keyed to this handler type, so its messages can be filtered apart from other
    ''' handlers.
    ''' </summary>
    Dim _Log As log4net.ILog = EarthSoft.Common.log4net.GetLogger(GetType(ALLAFENHandler))
    ''' <summary>
    ''' These table references stay Nothing until AddDataHandlers copies them from the format
    ''' definition, and the column-change handlers are attached to these same objects.
    ''' </summary>
    Dim Organization As DataTable
    Dim Projects As DataTable
    Dim Locations As DataTable
    Dim Indices As DataTable
    Dim Activities As DataTable
    Dim Result As EddTable
    Dim Metrics As EddTable
    Dim Files As EddTable
    ''' <summary>
    ''' Stays Nothing unless the package contains rt_analyte_detail, so any reader must test for
    ''' Nothing first.
    ''' </summary>
    Dim rt_analyte_detail As DataTable = Nothing
    ''' <summary>
    ''' Filled only when the package has a database connection; otherwise it stays Nothing. Its
    ''' default view is sorted by facility_code, so DefaultView.Find can take a facility code.
    ''' </summary>
    Dim dtFacilities As DataTable

    ''' <summary>
    ''' Taken by name from the Results table's parent relations in AddDataHandlers and passed to
    ''' ERR79, so date checks on an activity can see the results under it.
    ''' </summary>
    Dim SampleResultRelation As EddRelation
    Dim SampleMetricRelation As EddRelation
    Dim SampleActivityRow As DataRow
    Dim IsLoading As Boolean = False

    ' used in the RESULT checker
    Private resultChecker As EarthSoft.EDP.Checks.Result
    Private dsHelper As New DataSetHelper()

    Dim dtCounty_State As New DataTable("County")
    ''' <summary>
    ''' Rows come from the result_value_code schema enumeration in AddDataHandlers, one row per
    ''' enumeration value, with the characteristic name it applies to when the schema gives one.
    ''' </summary>
    Dim dtResultValue As New DataTable("ResultValue")
    ''' <summary>
    ''' Rows come from the activity_type_code schema enumeration; the two flag columns come from the
    ''' first and second extra attributes on each value, in that order.
    ''' </summary>
    Dim dtActivityType As New DataTable("ActivityType")
    ''' <summary>
    ''' Entries are stored in lower case and List.Contains is case-sensitive, so a value must be
    ''' lower-cased before it is looked up, e.g. "MDL" only matches as "mdl".
    ''' </summary>
    Dim limitTypes As New List(Of String)
    ''' <summary>
    ''' Holds four cache tables: task, location, sample and facility. Each is keyed by facility_id
    ''' plus a code and carries a found flag.
    ''' </summary>
    Private dbCachedData As New DataSet

    Dim detectFlags As New Hashtable

    ''' <summary>
    ''' Each reference table and view below stays Nothing unless the package contains the source
    ''' table, so code using them must test for Nothing.
    ''' </summary>
    Dim rt_timezone As DataTable = Nothing
    Dim vw_timezone As DataView = Nothing
    Dim rt_county As DataTable = Nothing
    Dim vw_county As DataView = Nothing
    Dim rt_analyte As DataTable = Nothing
    Dim vw_analyte As DataView = Nothing
    Dim dt_sample As DataTable = Nothing
    Dim vw_sample As DataView = Nothing
    Dim dt_test As DataTable = Nothing
    Dim vw_test As DataView = Nothing

    Dim dv_Activities As DataView = Nothing
    Dim rt_remap_detail As DataTable = Nothing
    Dim vw_remap_detail As DataView = Nothing
    ''' <summary>
    ''' A single error object created with an empty message and this handler as owner, kept for
    ''' reuse across checks.
    ''' </summary>
    Dim RowError As New EddError(String.Empty, Me)
    Dim skipErr69 As Boolean = False
    Dim skipErr70 As Boolean = False
    Dim skipErr71 As Boolean = False
    Dim skipAnalytePopulate As Boolean = False
    Dim FacilityID As Integer = -1

    Dim Samples As New Dictionary(Of String, SampleRecord)
    Dim ClearDictionary As Boolean = False

    Dim FileID As Integer
    Dim dbFiles As New DataSet

    ''' <summary>
    ''' Calls the base constructor first, then fills the limit types and creates the cache tables,
    ''' so they exist before AddDataHandlers is called.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' All eight names are lower case and include both long forms and short forms such as "lrl"
        ' and "mdl", so either spelling in the data can match.
        limitTypes.Add("lower quantitation limit")
        limitTypes.Add("upper quantitation limit")
        limitTypes.Add("method detection level (mdl)")
        limitTypes.Add("lower reporting limit")
        limitTypes.Add("upper reporting limit")
        limitTypes.Add("lrl")                            ' 'DetectionQuantitationLimitTypeName'. 
        limitTypes.Add("mdl")                            ' These were changed from the Enumerated 
        limitTypes.Add("lql")                            ' types to a string when lookups were 
                                                         ' removed.

        resultChecker = New EarthSoft.EDP.Checks.Result(Me)

        ' The primary key is the pair (facility_id, task_code), so the same task code may appear
        ' once per facility. Adding a second row with, say, (5, "T1") throws a
        ' ConstraintException, and Rows.Find needs both values in that order.
        Dim dt_task As New DataTable("dt_task")
        Dim dc_task_facility_id As DataColumn = dt_task.Columns.Add("facility_id", GetType(System.Int32))
        ' "string".GetType yields System.String, so the code column is a String column; the same
        ' idiom is used for the other code columns.
        Dim dc_task_code As DataColumn = dt_task.Columns.Add("task_code", "string".GetType)
        Dim dc_task_found As DataColumn = dt_task.Columns.Add("found", GetType(Boolean))
        dt_task.PrimaryKey = New DataColumn() {dc_task_facility_id, dc_task_code}
        dbCachedData.Tables.Add(dt_task)

        ' Same layout as the task cache, keyed by facility_id and sys_loc_code.
        Dim dt_location As New DataTable("dt_location")
        Dim dc_loc_facility_id As DataColumn = dt_location.Columns.Add("facility_id", GetType(System.Int32))
        Dim dc_loc_code As DataColumn = dt_location.Columns.Add("sys_loc_code", "string".GetType)
        Dim dc_loc_found As DataColumn = dt_location.Columns.Add("found", GetType(Boolean))
        dt_location.PrimaryKey = New DataColumn() {dc_loc_facility_id, dc_loc_code}
        dbCachedData.Tables.Add(dt_location)

        ' This local dt_sample hides the field of the same name; the table only goes into
        ' dbCachedData, and the field is set later from the package in AddDataHandlers.
        Dim dt_sample As New DataTable("dt_sample")
        Dim dc_smp_facility_id As DataColumn = dt_sample.Columns.Add("facility_id", GetType(System.Int32))
        Dim dc_smp_code As DataColumn = dt_sample.Columns.Add("sys_sample_code", "string".GetType)
        Dim dc_smp_found As DataColumn = dt_sample.Columns.Add("found", GetType(Boolean))
        dt_sample.PrimaryKey = New DataColumn() {dc_smp_facility_id, dc_smp_code}
        dbCachedData.Tables.Add(dt_sample)

        ' The key includes both facility_id and facility_code, so one id paired with two different
        ' codes gives two separate rows.
        Dim dt_facility As New DataTable("dt_facility")
        Dim dc_facility_id As DataColumn = dt_facility.Columns.Add("facility_id", GetType(System.Int32))
        Dim dc_facility_code As DataColumn = dt_facility.Columns.Add("facility_code", "string".GetType)
        Dim dc_facility_found As DataColumn = dt_facility.Columns.Add("found", GetType(Boolean))
        dt_facility.PrimaryKey = New DataColumn() {dc_facility_id, dc_facility_code}
        dbCachedData.Tables.Add(dt_facility)
    End Sub

    ''' <summary>
    ''' Stores the definition and its tables, then builds views over package reference tables,
    ''' attaches the validation handlers, and finally loads schema enumerations; the relation
    ''' lookups below need the tables already assigned.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef efd As EddFormatDefinition)

        Me.FormatDefinition = efd
        Me.Organization = efd.Tables("Organization")
        Me.Locations = efd.Tables("Locations")
        Me.Projects = efd.Tables("Projects")
        Me.Indices = efd.Tables("Indices")
        Me.Activities = efd.Tables("Activities")
        Me.Result = efd.Tables("Results")
        Me.Metrics = efd.Tables("Metrics")
        Me.Files = efd.Tables("Files")

        ' Required for Defaulting from Activities to Metric
        dv_Activities = New DataView(Activities, String.Empty, "Activity_ID, Activity_Type", DataViewRowState.None)

        Dim ds As New DataSet
        ' String.Format with no arguments returns the text unchanged, so this is a fixed query.
        Dim sql As String = String.Format("select facility_id, facility_code from dt_facility")
        ' Without a connection the query is skipped and dtFacilities stays Nothing.
        If efd.package.Connection IsNot Nothing Then
            efd.package.Connection.Fill(ds, "dt_facility", New SafeSqlString(sql))

            dtFacilities = ds.Tables("dt_facility")
            ' Sorting the default view by facility_code lets DefaultView.Find look up a facility
            ' by its code.
            dtFacilities.DefaultView.Sort = "facility_code"
        End If

        ' Add DataTable event handlers for custom validation
        AddHandler Locations.ColumnChanged, AddressOf CheckMonitoringLocation
        ' Each table gets its own dispatcher; the dispatcher picks checks by the ordinal of the
        ' changed column.
        AddHandler Indices.ColumnChanged, AddressOf CheckBiologicalHabitatIndex
        AddHandler Activities.ColumnChanged, AddressOf CheckActivity
        AddHandler efd.Tables("ActivitySites").ColumnChanged, AddressOf CheckActivitySites
        AddHandler efd.Tables("Metrics").ColumnChanged, AddressOf CheckActMetric
        AddHandler Result.ColumnChanged, AddressOf CheckResult
        AddHandler Files.ColumnChanged, AddressOf CheckFiles
        ' The lambda drops the sender and passes the row-change arguments to ERR57, so it runs on
        ' every row change of Organization, including added rows.
        AddHandler Organization.RowChanged, Sub(sender, e) ERR57(e)

        'Handle Result Load
        AddHandler Result.AfterDataLoad, AddressOf AfterDataLoad

        ' Optional table; when the package lacks it, rt_analyte_detail keeps its Nothing value.
        If FormatDefinition.package.Tables.Contains("rt_analyte_detail") Then
            rt_analyte_detail = efd.package.Tables("rt_analyte_detail")
        End If

        ' Add remap data if it exists
        If FormatDefinition.package.Tables.Contains("rt_remap_detail") Then
            rt_remap_detail = efd.package.Tables("rt_remap_detail")
            ' Only rows with REMAP_CODE 'WQX' are visible through this view, and the sort lets
            ' Find take an (EXTERNAL_FIELD, EXTERNAL_VALUE) pair.
            vw_remap_detail = New DataView(rt_remap_detail, "REMAP_CODE = 'WQX'", "EXTERNAL_FIELD, EXTERNAL_VALUE", DataViewRowState.None)
        End If

        'get src of vw_timezone
        If FormatDefinition.package.Tables.Contains("rt_timezone") Then
            rt_timezone = efd.package.Tables("rt_timezone")
            ' Sorted on timezone_code so a time zone code can be found with a one-key Find.
            vw_timezone = New DataView(rt_timezone, String.Empty, "timezone_code", DataViewRowState.None)
        End If

        'get src of vw_county
        If FormatDefinition.package.Tables.Contains("rt_county") Then
            rt_county = efd.package.Tables("rt_county")
            ' The two-column sort means Find needs a county name and a state code together, in
            ' that order.
            vw_county = New DataView(rt_county, String.Empty, "county_name, state_code", DataViewRowState.None)
        End If

        'get src of vw_analyte
        If FormatDefinition.package.Tables.Contains("rt_analyte") Then
            rt_analyte = efd.package.Tables("rt_analyte")
            ' Sorted on chemical_name so an analyte can be found by name alone.
            vw_analyte = New DataView(rt_analyte, String.Empty, "chemical_name", DataViewRowState.None)
        End If

        ' When a sample is ready to POST, we'll need to GET a sample reference so
        ' we can associate the sample data with the proper sample ID
        If FormatDefinition.package.Tables.Contains("dt_sample") Then
            dt_sample = efd.package.Tables("dt_sample")
            ' Sorted on sys_sample_code so a sample can be found by its code.
            vw_sample = New DataView(dt_sample, String.Empty, "sys_sample_code", DataViewRowState.None)
        End If

        ' When a sample is ready to POST, we'll need to GET a sample reference so
        ' we can associate the sample data with the proper test reference
        If FormatDefinition.package.Tables.Contains("dt_test") Then
            dt_test = efd.package.Tables("dt_test")

            ' we'll want to find the unique combination on this test object, and apply
            ' this lookup to the main Sample observation object.
            vw_test = New DataView(dt_test, String.Empty, "sample_id, analytic_method, analysis_date, fraction, column_number, test_type, biological_intent, taxon, unknown_species_identifier, basis, temp_basis, duration_basis, dilution_factor, custom_field_1", DataViewRowState.None)
        End If

        ' Activities now has both a row-change handler and the column-change handler attached
        ' above, so a single edit can trigger both.
        AddHandler Activities.RowChanged, AddressOf Activities_RowChanged

        ' The relation is looked up by name; if the Results table has no relation called
        ' FK_Result_Activity, the field is Nothing.
        SampleResultRelation = Result.ParentRelations("FK_Result_Activity")

        ' Same lookup for Metrics, giving the activity that each metric row hangs under.
        SampleMetricRelation = Metrics.ParentRelations("FK_Metrics_Activity")

        ' not really using this column, but good practice to create the structure
        dtCounty_State.Columns.Add("county_code")
        dtCounty_State.Columns.Add("state_code")

        ' Each result code is paired with the characteristic name it belongs to, since one code
        ' can apply to a whole set of characteristics.
        dtResultValue.Columns.Add("result_code")
        dtResultValue.Columns.Add("characteristic_name")
        ' Sorting to help speed up the query inside the CheckResult()
        dtResultValue.DefaultView.Sort = "characteristic_name, result_code"

        ' The two flag columns are left empty when the schema value carries no matching extra
        ' attribute.
        dtActivityType.Columns.Add("activity_code")
        dtActivityType.Columns.Add("location_required")
        dtActivityType.Columns.Add("analytical_method_required")

        ' parse the XML schema enumerations and load those values into a local
        ' Dictionary that is accessible to facilitate lookup domains during
        ' data deposition and validation. 
        Dim xsenum As System.Xml.Schema.XmlSchemaObjectEnumerator = efd.Schema.Includes.GetEnumerator
        While xsenum.MoveNext
            Dim xsobj As System.Xml.Schema.XmlSchemaObject = xsenum.Current
            Dim xinc As System.Xml.Schema.XmlSchemaInclude = xsobj

            ' ToLower makes the "-enum" test case-insensitive, so a location containing "-ENUM"
            ' also matches.
            If xinc.SchemaLocation.ToLower().Contains("-enum") Then
                ' parse the simpleType.
                Dim xinc_senum As System.Xml.Schema.XmlSchemaObjectEnumerator = xinc.Schema.Items.GetEnumerator
                While xinc_senum.MoveNext()
                    Dim xinc_sobj As System.Xml.Schema.XmlSchemaObject = xinc_senum.Current
                    Dim xinc_st As System.Xml.Schema.XmlSchemaSimpleType = xinc_sobj

                    ' Only result_value_code and activity_type_code load rows; any other simple
                    ' type name is passed over.
                    Select Case xinc_st.Name
                        Case "county_code"

                        Case "result_value_code"
                            ' The simple type's content is treated as a restriction, and its
                            ' facets are enumerated one by one.
                            Dim rvenum = CType(CType(xinc_sobj, System.Xml.Schema.XmlSchemaSimpleType).Content, System.Xml.Schema.XmlSchemaSimpleTypeRestriction).Facets.GetEnumerator
                            While rvenum.MoveNext
                                Dim fact As System.Xml.Schema.XmlSchemaObject = rvenum.Current
                                ' get only the enumerations only
                                If fact.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                    Dim rw As DataRow = dtResultValue.NewRow
                                    Dim xmlEnum As System.Xml.Schema.XmlSchemaEnumerationFacet = CType(fact, System.Xml.Schema.XmlSchemaEnumerationFacet)
                                    ' Values are trimmed so stray spaces in the schema do not
                                    ' break later matches.
                                    rw("result_code") = xmlEnum.Value.Trim
                                    ' added characteristic_name to indicate which results set it applies to.
                                    ' user reported that current data file did not have a one-to-one relationship;
                                    ' in this case, the set was of interest and indicated that the data provider
                                    ' was trying to indicate an entre set and the code was a remark about the set.
                                    If xmlEnum.UnhandledAttributes IsNot Nothing AndAlso xmlEnum.UnhandledAttributes.Length > 0 Then
                                        ' Only the first extra attribute is read; if none exists,
                                        ' characteristic_name stays null for that code.
                                        rw("characteristic_name") = xmlEnum.UnhandledAttributes(0).Value.Trim
                                    End If
                                    ' A row is added even without a characteristic name, so codes
                                    ' that apply to every characteristic are kept.
                                    dtResultValue.Rows.Add(rw)
                                End If
                            End While
                        Case "activity_type_code"
                            ' Same facet walk as for result values, filling the activity type
                            ' table instead.
                            Dim atenum = CType(CType(xinc_sobj, System.Xml.Schema.XmlSchemaSimpleType).Content, System.Xml.Schema.XmlSchemaSimpleTypeRestriction).Facets.GetEnumerator
                            While atenum.MoveNext
                                Dim fact As System.Xml.Schema.XmlSchemaObject = atenum.Current

                                ' get only the enumerations only
                                If fact.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                    Dim rw As DataRow = dtActivityType.NewRow
                                    Dim xmlEnum As System.Xml.Schema.XmlSchemaEnumerationFacet = CType(fact, System.Xml.Schema.XmlSchemaEnumerationFacet)
                                    rw("activity_code") = xmlEnum.Value.Trim

                                    If xmlEnum.UnhandledAttributes IsNot Nothing AndAlso xmlEnum.UnhandledAttributes.Length > 0 Then
                                        ' Depends on attribute order in the schema: the first
                                        ' extra attribute is always read as location_required.
                                        rw("location_required") = xmlEnum.UnhandledAttributes(0).Value.Trim
                                    End If

                                    If xmlEnum.UnhandledAttributes IsNot Nothing AndAlso xmlEnum.UnhandledAttributes.Length > 1 Then
                                        ' The second extra attribute, when present, is read as
                                        ' analytical_method_required; with only one attribute this
                                        ' column stays null.
                                        rw("analytical_method_required") = xmlEnum.UnhandledAttributes(1).Value.Trim
                                    End If

                                    ' Each activity type enumeration value becomes one row, with
                                    ' or without its flag attributes.
                                    dtActivityType.Rows.Add(rw)
                                End If
                            End While
                    End Select
                End While
            End If
        End While
    End Sub

    ''' <summary>
    ''' Assign custom error messages to data validation error
    ''' </summary>
    ''' <param name="err"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        ' Codes without a case here fall through to the base message; for example ERR09 has no
        ' case, so its text comes from MyBase.ErrorMessage.
        Select Case err
            Case EddErrors.ERR01
                Return "Assemblage_Sampled_Name is required if Medium='Biological'."
            Case EddErrors.ERR02
                Return "If Net_Type, Net_Surface_Area, Net_Surface_Area_Unit, Net_Mesh_Size or Net_Mesh_Size_Unit is populated, then the others are required."
            Case EddErrors.ERR03
                Return "Boat_Speed is required if Net_Type='Net/Horizontal Tow'."
            Case EddErrors.ERR04
                Return "If Activity_Depth is populated, then Activity_Upper_Depth and Activity_Lower_Depth cannot be populated."
            Case EddErrors.ERR05
                Return "If Preparation_Method_ID, Preparation_Method_ID_Context, or Preparation_Method_Name is populated then either Chemical_Preservative or Thermal_Preservative must be populated."
            Case EddErrors.ERR06
                Return "Source_Map_Scale_Numeric is required if Lat_Lon_Method='INTERPOLATION MAP'."
            Case EddErrors.ERR07
                Return "If Result_Detection_Condition is 'Detected and Quantified', then Result_Text is required otherwise Result_Text must be empty."
            Case EddErrors.ERR08
                Return "If Biological_Intent='GROUP SUMMARY', then Group_Summary_Count_or_Weight is required."
            Case EddErrors.ERR10
                Return "Biological_Intent is required if any of the biological result fields are populated.  Biological result fields include Biological_Individual_ID to Frequency_Class_Upper_Bound_3."
            Case EddErrors.ERR11
                Return "If Biological_Intent='Frequency Class', then Characteristic_Name must be 'Count'."
            Case EddErrors.ERR12
                Return "If Biological_Intent='Population Census', then Characteristic_Name must be 'Count' or 'Total Sample Weight'."
            Case EddErrors.ERR13
                Return "If Results.Biological_Intent or Activities.Medium='Tissue', then the other must also be 'Tissue' and Results.Tissue_Anatomy must be populated."
            Case EddErrors.ERR14
                Return "If Results.Result_Detection_Condition='Not Detected', 'Present Below Quantification Limit', or 'Present Above Quantification Limit' then the associated Method_Detection_Limit, Lower_Quantification_Limit, or Upper_Quantification_Limit is required."
            Case EddErrors.ERR15
                Return "If Activity_Upper_Depth or Activity_Lower_Depth is populated, then the other is required."
            Case EddErrors.ERR16
                Return "If Activity_Type='Sample-Integrated Vertical Profile', then Activity_Upper_Depth and Activity_Lower_Depth are required."
            Case EddErrors.ERR17
                Return "County code does not belong to the selected state code."
            Case EddErrors.ERR18
                Return "If Characteristic_Name ends with the phrase 'Choice List', then Result_Text must match the domain list value."
            Case EddErrors.ERR19
                Return "Maximum number of rows is 1."
            Case EddErrors.ERR20
                Return "If Resource_Title_Name, File_Name_or_Resource_ID, or Resource_Date is populated, then the others are required."
            Case EddErrors.ERR21
                Return "If Net_Type is populated, then Collection_Equipment_Name must be of the same type."
            Case EddErrors.ERR22
                Return "If Activity_Type contains 'Sample', then Collection_Method_ID is required."
            Case EddErrors.ERR23
                Return "Characteristic_Name indicates Filtered_Fraction is required, 'NA' cannot be used."
            Case EddErrors.ERR24
                Return "If Activity_ID is populated then Activities.Location_ID must be populated."
            Case EddErrors.ERR25
                Return "Field must be populated unless there is a remap for a null value in rt_remap_detail."
            Case EddErrors.ERR26
                Return "If Activities.Activity_Type='Field Msr/Obs-Portable Data Logger' or 'Quality Control Field Replicate Portable Data Logger', then Data_Logger_Line_Name is required."
            Case EddErrors.ERR27
                Return "If DetectionQuantitationLimitTypeName='Lower Quantitation Limit', 'Upper Quantitation Limit', 'Method Detection Level (MDL)', 'Lower Reporting Limit', 'Upper Reporting Limit', 'LRL', 'MDL', or 'LQL' then DetectionQuantitationLimitMeasureValue must be numeric."
            Case EddErrors.ERR28
                Return "Limit_Comment must be empty unless Method_Detection_Limit, Lower_Quantification_Limit, or Upper_Quantification_Limit is populated."
            Case EddErrors.ERR29
                Return "If Result_Text starts with '<' then Result_Detection_Condition must be 'Not Detected'."
            Case EddErrors.ERR30
                Return "If Result_Text starts with '<' then Method_Detection_Limit must equal the value after the < symbol."
            Case EddErrors.ERR31
                Return "If Result_Text starts with '>' then Result_Detection_Condition must be 'Present Above Quantification Limit'."
            Case EddErrors.ERR32
                Return "If Result_Text starts with '>' then Upper_Quantification_Limit must equal the value after the > symbol."
            Case EddErrors.ERR33
                Return "If Result_Text starts with '^' then Result_Detection_Condition must be 'Present Below Quantification Limit'."
            Case EddErrors.ERR34
                Return "If Result_Text starts with '^' then Lower_Quantification_Limit must equal the value after the ^ symbol."
            Case EddErrors.ERR35
                Return "Location_ID must begin with Park_Code followed by an underscore (i.e.'PARK_')."
            Case EddErrors.ERR36
                Return "If Result_Detection_Condition is 'Not Detected', Method_Detection_Limit is required."
            Case EddErrors.ERR37
                Return "If Result_Detection_Condition is 'Present Above Quantification Limit', Upper_Quantification_Limit is required."
            Case EddErrors.ERR111
                Return "If Result_Detection_Condition is 'Present Below Quantification Limit', Lower_Quantification_Limit is required."
            Case EddErrors.ERR115
                Return "Date and Time can't be before Activity_Start_Date and Activity_Start_Time"
            Case EddErrors.ERR116
                Return "Sample/Activity must have related test/result."
            Case EddErrors.ERR117
                Return "If Entered, Method_Detection_Limit must be < Lower_Quantification_Limit which must be < Upper_Quantification_Limit."
            Case EddErrors.ERR118
                Return "Result_Text values must be >= Lower_Quantification_Limit and <= Upper_Quantification_Limit.  Result_Text values shouldn't be < Method_Detection or Lower_Quantification_Limit, or > Upper_Quantification_Limit."
            Case EddErrors.ERR119
                Return "Activity_End_Date/Time can't occur before the Activity_Start_Date/Time."
            Case EddErrors.ERR120
                Return "Activity_End_Time_Zone must be in the same geographic region as Activity_Start_Time_Zone."
            Case EddErrors.ERR121
                Return "Activity_Depth or Activity_Upper_Depth and Activity_Lower_Depth are required if Activity_Depth_Unit is provided."
            Case EddErrors.ERR122
                Return "This field should not be populated if there is no elevation entered."
            Case EddErrors.ERR123
                Return "This field should not be populated if both Location latitude and longitude haven't been entered."
            Case EddErrors.ERR124
                Return "This field should not be populated if both ActivitySite latitude and longitude haven't been entered."
            Case EddErrors.ERR125
                Return "Result_Unit must be entered if a Method_Detection_Limit, Lower_Quantification_Limit, or Upper_Quantification_Limit has been entered."
            Case EddErrors.ERR126
                Return "Characteristic_Name indicates Analytical_Method_ID must be entered."
            Case EddErrors.ERR127
                Return "Characteristic_Name indicates Method_Speciation must be entered, 'None' cannot be used."
            Case EddErrors.ERR128
                Return "If Activities.Medium='Biological' or 'Tissue', then Subject_Taxon is required."
            Case EddErrors.ERR129
                Return "If Biological_Intent='Individual', then Biological_Individual_ID is required."
        End Select
        ' Reached for every code not matched above, so the base handler supplies the default text.
        Return MyBase.ErrorMessage(err)
    End Function

    ''' <summary>
    ''' Runs once the Results table has loaded. For each non-comment row with a Characteristic_Name
    ''' it remaps the name, moves text results into Result_Comment and adjusts duplicate times, then
    ''' refreshes the table once.
    ''' </summary>
    Public Sub AfterDataLoad(ByVal table As EddTable)

        Dim resRow As System.Data.DataRow
        For Each resRow In table.Rows
            If Not IsCommentRow(resRow) Then
                If Not resRow.IsNull("Characteristic_Name") Then
                    Dim characteristicName As String = resRow("Characteristic_Name").ToString

                    'remap Characteristic_Name, if provided
                    If FormatDefinition.package.Tables.Contains("rt_remap_detail") AndAlso FormatDefinition.package.Tables("rt_remap_detail").Rows.Count > 0 Then
                        ' Remap is only called when rt_remap_detail has at least one row, which
                        ' also keeps Rows(0) from failing on an empty table; the "(text)" test
                        ' below then sees the remapped name.
                        resRow("Characteristic_Name") = Remap(resRow("Characteristic_Name"), "Characteristic_Name", resRow, "Characteristic_Name", FormatDefinition.package.Tables("rt_remap_detail").Rows(0))
                    End If

                    ' Older Files with '(text)', Need to move text to Result_Comment
                    If resRow("Characteristic_Name").ToString.ToLower.Contains("(text)") AndAlso _
                        Not resRow.IsNull("Result_Text") AndAlso _
                        Not resRow("Result_Text").ToString = "*Text" AndAlso _
                        Not resRow("Result_Text").ToString = "See Remark" AndAlso _
                        Not resRow("Result_Text").ToString = "See Remark for TEXT" Then

                        'Migrate Result_Result_Text to Result_Comment
                        'Set Result_Result_Text to "See Remark for TEXT"
                        If Not resRow.IsNull("Result_Comment") Then
                            ' Example: Result_Text "12.5" with Result_Comment "field note" becomes
                            ' Result_Comment "12.5", a CRLF, then "field note". The text goes
                            ' first so the comment keeps the earlier note.
                            resRow("Result_Comment") = resRow("Result_Text") & vbCrLf & resRow("Result_Comment")
                        Else
                            resRow("Result_Comment") = resRow("Result_Text")
                        End If
                        ' Because "See Remark for TEXT" is one of the excluded values in the test
                        ' above, running this step again on the same row does not move the marker
                        ' into the comment a second time.
                        resRow("Result_Text") = "See Remark for TEXT"
                    End If
                    ' Runs after the remap and text move, so it sees the final Characteristic_Name
                    ' and Result_Text values of the row.
                    UpdateDuplicateRowTime(table, resRow)
                End If
            End If
        Next
        ' A single Refresh after the loop, rather than one per row, applies all the edits made
        ' above.
        table.Refresh()
    End Sub

    ' call this from the activities table
    Private Sub CheckMonitoringLocation(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' Matches the changed column's ordinal against the Locations_ values, so those values must
        ' follow the table's column order; columns that match no case get no check.
        Select Case e.Column.Ordinal
            Case Locations_.Park_Code, Locations_.Location_ID
                ERR72(e)
            Case Locations_.Alternate_Location_ID, Locations_.Alternate_Location_ID_Context
                ERR07(e)
            Case Locations_.Lat_Lon_Method, Locations_.Source_Map_Scale_Numeric
                ERR08(e)
            ' Every elevation column runs both ERR09 and ERR86, so changing any one of them checks
            ' the group again.
            Case Locations_.Elevation, Locations_.Elevation_Unit, Locations_.Elevation_Method, Locations_.Elevation_Datum
                ERR09(e)
                ERR86(e)
            Case Locations_.State_Code, Locations_.County_Code
                ERR04(e)
                ERR53(e)
            Case Locations_.Well_Type, Locations_.Aquifer_Name, Locations_.Formation_Type
                ERR10(e)
            Case Locations_.Well_Hole_Depth, Locations_.Well_Hole_Depth_Unit
                ' ERR05 receives the names of a value column and its unit column; the same pair
                ' check is reused below for other pairs and in CheckActivity.
                ERR05(e, "Well_Hole_Depth", "Well_Hole_Depth_Unit")
            Case Locations_.Contributing_Area, Locations_.Contributing_Area_Unit
                ERR05(e, "Contributing_Area", "Contributing_Area_Unit")
            Case Locations_.Drainage_Area, Locations_.Drainage_Area_Unit
                ERR05(e, "Drainage_Area", "Drainage_Area_Unit")
            Case Locations_.Lat_Lon_Accuracy, Locations_.Lat_Lon_Accuracy_Unit
                ERR05(e, "Lat_Lon_Accuracy", "Lat_Lon_Accuracy_Unit")
                ' Accuracy changes also run ERR87, the same check that Latitude and Longitude run
                ' below.
                ERR87(e)
            Case Locations_.Elevation_Accuracy, Locations_.Elevation_Accuracy_Unit
                ERR05(e, "Elevation_Accuracy", "Elevation_Accuracy_Unit")
                ERR86(e)
            Case Locations_.Latitude, Locations_.Longitude
                ERR87(e)
        End Select
    End Sub

    Private Sub CheckBiologicalHabitatIndex(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' Only three groups of columns trigger checks here; other Indices columns are not checked
        ' on change.
        Select Case e.Column.Ordinal
            Case Indices_.Project_ID
                ERR67(e)
            Case Indices_.Location_ID
                ERR60(e)
            Case Indices_.File_Name_or_Resource_ID, Indices_.Resource_Date, Indices_.Resource_Title_Name
                ERR58(e)
        End Select
    End Sub

    Private Sub CheckActivity(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' Dispatches on the ordinal of the changed Activities column; several columns share a
        ' check so that editing either side of a related pair runs it again.
        Select Case e.Column.Ordinal
            Case Activities_.Container_Size, Activities_.Container_Size_Unit
                ERR05(e, "Container_Size", "Container_Size_Unit")
            Case Activities_.Activity_Upper_Depth, Activities_.Activity_Lower_Depth
                ' Upper and lower depths run the same depth checks as Activity_Depth, plus ERR50
                ' and ERR51.
                ERR02(e)
                ERR50(e)
                ERR51(e)
                ERR85(e)
            Case Activities_.Activity_Depth
                ERR02(e)
                ERR85(e)
            Case Activities_.Activity_Depth_Unit
                ERR85(e)
            Case Activities_.Activity_Start_Date
                ERR83(e)
                ' This pairs the changed column with Activity_Start_Time and checks it against the
                ' results related through SampleResultRelation.
                ERR79(e, e.Column.ColumnName, "Activity_Start_Time", SampleResultRelation)
            Case Activities_.Activity_End_Date
                ERR83(e)
                ' Same pairing as for the start date, using Activity_End_Time and the results
                ' under the activity.
                ERR79(e, e.Column.ColumnName, "Activity_End_Time", SampleResultRelation)
            Case Activities_.Activity_Start_Time
                ERR83(e)
                ' Start time and start time zone both run ERR76, so a change to either one checks
                ' them again as a pair.
                ERR76(e)
            Case Activities_.Activity_Start_Time_Zone
                ERR84(e)
                ERR76(e)
            Case Activities_.Activity_End_Time
                ERR83(e)
                ' End time and end time zone both run ERR61, just as the start pair does with
                ' ERR76.
                ERR61(e)
            Case Activities_.Activity_End_Time_Zone
                ERR84(e)
                ERR61(e)
            Case Activities_.Activity_ID
                ERR48(e)
            Case Activities_.Medium
                ERR19(e)
                ' ERR48 runs for both Medium and Activity_ID, and ERR19 for both Medium and
                ' Assemblage_Sampled_Name.
                ERR48(e)
            Case Activities_.Medium_Subdivision
                ERR64(e)
            Case Activities_.Activity_Type
                ' Activity_Type shares ERR51 with the depth columns, ERR56 with Location_ID and
                ' ERR20 with Collection_Method_ID, so each of those checks runs again when the
                ' type changes.
                ERR51(e)
                ERR56(e)
                ERR20(e)
            Case Activities_.Assemblage_Sampled_Name
                ERR19(e)
            Case Activities_.Boat_Speed, Activities_.Boat_Speed_Unit
                ERR05(e, "Boat_Speed", "Boat_Speed_Unit")
                ERR25(e)
            Case Activities_.Chemical_Preservative, Activities_.Thermal_Preservative
                ERR17(e)
            Case Activities_.Collection_Duration, Activities_.Collection_Duration_Unit
                ERR05(e, "Collection_Duration", "Collection_Duration_Unit")
            Case Activities_.Current_Speed, Activities_.Current_Speed_Unit
                ERR05(e, "Current_Speed", "Current_Speed_Unit")
            Case Activities_.Location_ID
                ERR56(e)
                ERR60(e)
            Case Activities_.Net_Surface_Area, Activities_.Net_Surface_Area_Unit, Activities_.Net_Mesh_Size, Activities_.Net_Mesh_Size_Unit
                ' All four net size columns share ERR23 with Net_Type, so any change in the net
                ' group checks it again.
                ERR23(e)
            Case Activities_.Net_Type
                ERR23(e)
                ' ERR03 runs for both Net_Type and Collection_Equipment_Name, so each of them
                ' checks the other.
                ERR03(e)
            Case Activities_.Project_ID
                ERR67(e)
            Case Activities_.Reach_Length, Activities_.Reach_Length_Unit
                ERR05(e, "Reach_Length", "Reach_Length_Unit")
            Case Activities_.Reach_Width, Activities_.Reach_Width_Unit
                ERR05(e, "Reach_Width", "Reach_Width_Unit")
            Case Activities_.Collection_Effort, Activities_.Collection_Effort_Gear_Type
                ERR05(e, "Collection_Effort", "Collection_Effort_Gear_Type")
            Case Activities_.Collection_Equipment_Name
                ERR28(e)
                ERR03(e)
            Case Activities_.Collection_Method_ID
                ERR28(e)
                ERR20(e)
            Case Activities_.Container_Type, Activities_.Container_Color, Activities_.Transport_Storage_Description
                ' The container fields and Preparation_Method_ID all run ERR16; Activities columns
                ' not named in any case are not checked on change.
                ERR16(e)
            Case Activities_.Preparation_Method_ID
                ERR16(e)
        End Select
    End Sub
End Class
