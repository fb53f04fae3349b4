Option Infer Off
Option Strict On
Imports EarthSoft.EDP
Imports EarthSoft.EDP.EddCustomHandler
Imports EarthSoft.Common.ExtensionMethods
Imports System.Data


Partial Public Class EPAR9Handler
    Inherits EddCustomHandler

    '------------------------------------------------------------------------------
    ' COMMON DECLARATIONS

    Dim _eddFormatDefinition As EddFormatDefinition

    ' Frequently used tables
    Dim DataProvider As DataTable

    Dim Sample As DataTable
    Dim TestResultQC As DataTable
    Dim Location As DataTable
    Dim BasicChemistry As DataTable
    Dim FieldResults As DataTable
    Dim Files As DataTable
    Dim BasicLocations As DataTable
    Dim VITestResultQC As DataTable
    Dim Site As DataTable

    ' Frequently used Relations
    Dim Smp_TrsQc As EddRelation
    Dim VISmp_TrsQc As EddRelation


    'In addition to the standard checks, if CustomHandlers choose to implement a result checker, they have 
    'the option of reporting thier own text or the EDP text (i.e. the original text you see within the
    'decoder for each check.
    Dim sampleRow As DataRow
    ''' <summary>
    ''' The result checker is created with this handler as its owner when the field is initialized,
    ''' before AddDataHandlers runs.
    ''' </summary>
    Dim resultChecker As New EarthSoft.EDP.Checks.Result(Me)

    Dim _IsLoading As Boolean = False
    ''' <summary>
    ''' The placeholders are filled in this order: sys_sample_code, lab_anl_method_name,
    ''' analysis_date, total_or_dissolved and test_type. Each value is placed inside single quotes
    ''' in the filter expression.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND total_or_dissolved = '{3}' AND test_type = '{4}'"
    Dim DbLocations As New List(Of String)
    Dim DbSubfacilities As New Dictionary(Of String, Boolean)
    Dim DPR_Lookup As New Dictionary(Of String, EddLookup)
    Dim DPR_HasDataRow As Boolean = False
    Dim _ButtonClicked As Boolean = False
    Dim OpenDialog As Object
    '========================================================================
    '
    ''' <summary>
    ''' Returns the text portion of a given error code number
    ''' </summary>
    ''' <param name="err">Error code to retrieve text of</param>
    ''' <returns>Text of given error code</returns>
    ''' <remarks>This function must handle each of the error codes reported by 
    ''' the AddDataEventHandlers routine.  Generally, the developer should
    ''' implement this function as a CASE statement having a CASE for each of the
    ''' possible error codes.  The numeric codes used in the 'err' parameter
    ''' should be defined using symbolic names in an enumeration held in a separate
    ''' file (see EQuIS.CustomHandlerSample.vb for an example) which is included
    ''' in this project.  In this manner, the developer does not need to remember
    ''' what each error code represents and code readability is improved, too.</remarks>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        ' Codes 1 to 20 are this handler's own messages. Every custom code raised by the ERR
        ' routines needs a Case here, or the user sees the base class text instead.
        Select Case CLng(err)
            Case 1
                Return "If water_level_depth is empty and dry_indicator_yn is empty then remark is required."
            Case 2
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R."
            Case 3
                Return "Measurement_date cannot precede calibration_date."
            Case 4
                Return "Sample must have related test/result."
            Case 5
                Return "Reporting_detection_limit cannot be null when detect_flag=N."
            Case 6
                Return "Result_value is required where detect_flag=Y."
            Case 7
                Return "Cannot be less than the original concentration."
            Case 8
                Return "Sys_loc_code is required where sample_type_code=N."
            Case 9
                Return "Date cannot precede sample_date."
            Case 10
                Return "Parent sample code is required for the associated sample type."
            Case 11
                Return "Latitude and Longitude must be within bounds of the region."
            Case 12
                Return "Reporting_detection_limit cannot be negative unless one of the radiological fields (minimum_detectable_conc, counting_error, uncertainty, critical_value) are populated."
            Case 13
                Return "Sys_sample_code must be unique and cannot equal sys_loc_code.  Unique sys_sample_code example: MW-01_20110127 (sys_sample_code + sample_date)  See documentation for additional examples."
            Case 14
                Return "Geo_sample_code must be unique and cannot equal sys_loc_code.  Unique geo_sample_code example: MW-01_20110127 (geo_sample_code + sample_date)  See documentation for additional examples."
            Case 15
                Return "Sys_loc_code must exist in the parent table, package, or database."
            Case 16
                Return "If analysis_location does not equal 'FI', then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case 17
                Return "If dry_indicator_yn='N' then water_level_depth is required."
            Case 18
                Return "If top_casing_elev or depth_of_well is populated then depth_unit is required."
            Case 19
                Return "Company code already exists in the database"
            Case 20
                Return "Site code must exist in the database or as an entry in the Site table section."


            ' Any code not listed above is left to the base class, which supplies the standard EDP
            ' message text.
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select
    End Function

    '
    ''' <summary>
    ''' Hookup event handlers to be called after each record is entered (are cell level).
    ''' </summary>
    ''' <param name="Efd">The eddFormatDefinition object</param>
    ''' <remarks>
    ''' Each time a data value is changed on a data grid, the corresponding event(s) that 'front' the column
    ''' where the data has been changed are executed.  Generally, all of the event hookups are done in this
    ''' routine as a common place to set these hookups for easy reference and maintenance.</remarks>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        ' The format definition is kept so handlers can reach it after this method has returned.
        _eddFormatDefinition = Efd

        ' Get commonly used tables
        DataProvider = Efd.Tables("DataProvider_v1")
        Sample = Efd.Tables("Sample_v1")
        TestResultQC = Efd.Tables("TestResultQC_v1")
        Location = Efd.Tables("Location_v1")
        FieldResults = Efd.Tables("FieldResults_v1")
        Files = Efd.Tables("Files_v1")
        BasicLocations = Efd.Tables("BasicLocations_v1")
        VITestResultQC = Efd.Tables("VI_TestResultsQC_v1")
        BasicChemistry = Efd.Tables("BasicChemistry_v1")
        Site = Efd.Tables("Site_v1")


        ' Add any of your own handlers.
        AddHandler DataProvider.ColumnChanged, AddressOf CheckDataProvider
        AddHandler Efd.Tables("BasicWater_Level_v1").ColumnChanged, AddressOf CheckBasicWater_Level
        AddHandler Efd.Tables("BasicGeology_v1").ColumnChanged, AddressOf CheckBasicGeology
        AddHandler Sample.ColumnChanged, AddressOf CheckSample
        AddHandler TestResultQC.ColumnChanged, AddressOf CheckTestResultQC
        AddHandler Location.ColumnChanged, AddressOf CheckLocation

        AddHandler BasicChemistry.ColumnChanged, AddressOf CheckBasicChemistry
        AddHandler BasicLocations.ColumnChanged, AddressOf CheckBasicLocations
        AddHandler Efd.Tables("GeologySamples_v1").ColumnChanged, AddressOf CheckGeologySamples
        AddHandler FieldResults.ColumnChanged, AddressOf CheckFieldResults
        AddHandler Efd.Tables("VI_Samples_v1").ColumnChanged, AddressOf CheckVISample
        AddHandler VITestResultQC.ColumnChanged, AddressOf CheckVITestResultQC
        AddHandler Efd.Tables("WaterLevel_v1").ColumnChanged, AddressOf CheckWaterLevel
        AddHandler Efd.Tables("Well_v1").ColumnChanged, AddressOf CheckWell
        AddHandler Efd.Tables("ExtractionInjectionWells_v1").ColumnChanged, AddressOf CheckExtractionInjectionWells
        AddHandler Efd.Tables("WellConstruction_v1").ColumnChanged, AddressOf CheckWellConstruction
        AddHandler Efd.Tables("Lithology_v1").ColumnChanged, AddressOf CheckLithology
        AddHandler Efd.Tables("DrillActivity_v1").ColumnChanged, AddressOf CheckDrillActivity
        AddHandler Efd.Tables("DownholePoint_v1").ColumnChanged, AddressOf CheckDownholePoint
        AddHandler Efd.Tables("WaterTable_v1").ColumnChanged, AddressOf CheckWaterTable
        AddHandler Efd.Tables("SoilGas_v1").ColumnChanged, AddressOf CheckSoilGas
        ' The batch tables use RowChanged instead of ColumnChanged. Their checks run once per
        ' committed row, not after every cell edit.
        AddHandler Efd.Tables("VI_Batches_v1").RowChanged, AddressOf CheckVIBatch
        AddHandler Efd.Tables("Batch_v1").RowChanged, AddressOf CheckBatch

        'Keeps track of what data provider codes are presetn in the data.
        AddHandler DataProvider.RowChanged, AddressOf Me.DPR_CrossCheck
        AddHandler DataProvider.RowDeleted, AddressOf Me.DPR_CrossCheck

        'For data review
        AddHandler Sample.RowChanged, AddressOf Me.ERR20

        'In addition to the standard checks, if CustomHandlers choose to implement a result checker, they have 
        'the option of reporting thier own text or the EDP text (i.e. the original text you see within the
        'decoder for each check.

        '   1     2     3     4     5     6     7     8
        ' 12345678901234567890123456789012345678901234567890
        'CODE 11 Message matches the text on your decoder
        'CODE 12 Alternate Message is used in place of the text that is on your decoder.  You'll have to 
        '       manually enter this text.

        'For example:
        'CODE 11 will display the message as "Date is too far in the future based on reporting resoltuion."
        'CODE 12 will display the message as "not applicable in your state"

        Smp_TrsQc = CType(TestResultQC, EddTable).ParentRelations("FK_TestResultQC_Sample.required")
        VISmp_TrsQc = CType(VITestResultQC, EddTable).ParentRelations("FK_VI_TestResultsQC_VI_Samples.required")
    End Sub


#Region "Column and Row changed handlers"
    'You'll create two "types" of Column Changed handlers.  First, is for the individual columns frequently used in multiple tables.  Second,
    'is for a table as a whole that has lots of specialized logic.  In this handler it is recommended, that you not only create a RowChanged handler, but
    'also a RowDeleted handler if your logic needs to be re-evaluated as a result of the removal of a record.
    '
    'Column Changed names: CheckXXX, where XXX is the column name.  Each table the column exisits in will share the same changed column handler.  This is because
    'you will be using the ERR logic to enforce the same re-usable logic across all tables.
    '
    'Row Changed names: CheckYYY, where YYY is the table name.  Since there are many different validation logic's embedded here, it is easiest to
    'put everything in one handler.
    '
    'Other column handlers: If you have a column that requires a Column Handler for specialized logic, but you won't be using this logic for a re-usable
    'table or column, you will put the logic in a dedicated handler but it can still be in this section or you may create another Region deeper in the 
    'file or even another file all together. Keep things simple and the code will be easier to manage as the specs change.
    '----------------------------------------------------------------------------------------
    '
    'Details available for specific table and relationship requirements can be found in the EQuIS Enterprise EarthSoft Decoder (EDP/Checks.pdf)
    '
    'In addition to the standard checks, if CustomHandlers choose to implement a result checker, they have 
    'the option of reporting thier own text or the EDP text (i.e. the original text you may have seen in your
    'decoder for each check.
    '
    '   1     2     3     4     5     6     7     8
    ' 12345678901234567890123456789012345678901234567890
    'CODE 11 Message matches the text on your decoder
    'CODE 12 Alternate Message is used in place of the text that is on your decoder.  You'll have to 
    '       manually enter this text.
    '
    'For example:
    'CODE 11 will display the message as "Date is too far in the future based on reporting resoltuion."
    'CODE 12 will display the message as "not applicable in your state"

    ' *** CHECK Column Changed Handlers ***
#Region " CHECK varios tables "
    ''' <summary>
    ''' HardCheck: data_provider_code is required 
    ''' </summary>
    Private Sub CheckDataProvider(sender As Object, e As System.Data.DataColumnChangeEventArgs)
        ' ColumnName is lowercased before matching, so every Case label in these handlers must be
        ' written in lowercase. A label with capitals would never match and its check would
        ' silently stop running.
        Dim ColumnName As String = e.Column.ColumnName.ToLower()
        Select Case ColumnName
            Case "data_provider_code"
                ERR02(e)
        End Select

    End Sub

    Private Sub CheckSample(sender As Object, e As System.Data.DataColumnChangeEventArgs)

        Dim ColumnName As String = e.Column.ColumnName.ToLower()
        Select Case ColumnName
            ' ERR21 is called from both parent_sample_code and sample_type_code. The parent
            ' requirement depends on the sample type, so editing either column re-evaluates it.
            Case "parent_sample_code"
                ERR21(e)

            Case "sample_date"


            ' ERR06 checks sys_loc_code against the Location table. ERR19 and ERR05 also run here
            ' because they read sys_loc_code.
            Case "sys_loc_code"
                ERR19(e)
                ERR05(e)
                ERR06(e, Location)

            ' ERR05 runs from both sys_loc_code and sys_sample_code, so it is re-checked whichever
            ' of the two is edited.
            Case "sys_sample_code"
                ERR05(e)

            Case "sample_type_code"
                ERR19(e)
                ERR21(e)

        End Select

    End Sub

    Private Sub CheckVISample(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim ColumnName As String = e.Column.ColumnName.ToLower()
        Select Case ColumnName
            Case "sample_date"
                ' Not an EFD field - no code required
            Case "sys_loc_code"
                ERR05(e)
                ERR06(e, Location)

            Case "sys_sample_code"
                ERR05(e)

        End Select
        Exit Sub
    End Sub

    Private Sub CheckTestResultQC(sender As Object, e As System.Data.DataColumnChangeEventArgs)
        Dim ColumnName As String = e.Column.ColumnName.ToLower()
        Select Case ColumnName
            Case "cas_rn"
                LookupChemicalName(e)
            Case "critical_value"
                ERR03(e)
            Case "analysis_date"
                ' The original column name is passed, not the lowercased one. The same routine
                ' handles analysis_date, prep_date and leachate_date against the Sample relation.
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)

            Case "minimum_detectable_conc"
                ERR03(e)
            Case "prep_date" 'added 20171219
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            Case "leachate_date" 'added 20180112
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)
            ' ERR22 reads result_value and detect_flag, and ERR23 reads detect_flag and
            ' reporting_detection_limit. Each check is hooked to every column it reads so an edit
            ' to any of them re-runs it.
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR03(e)
                ERR23(e)
            ' ERR25 is called from any of these six columns, so a change to analysis_location or
            ' to any of the lab fields re-evaluates the same rule.
            Case "analysis_location",
                "lab_name_code",
                "qc_level",
                "lab_sample_id",
                "lab_matrix_code",
                "dilution_factor"
                ERR25(e)
            ' VerifyQualifiers runs only when interpreted_qualifiers changes. ERR30 also runs for
            ' the other qualifier and validation columns below.
            Case "interpreted_qualifiers" 'added 02072013
                ERR30(e)
                VerifyQualifiers(e) 'Added 20130212
            Case "lab_qualifiers",
            "validator_qualifiers",
            "validated_yn"
                ERR30(e)

            ' ERR03 runs first, then ERR32, for both counting_error and uncertainty.
            Case "counting_error" 'Added 20180112
                ERR03(e)
                'REQUIRED UNLESS other fields specified or detect_flag=N
                ERR32(e)
            Case "uncertainty" 'Added 20180112
                ERR03(e)
                'REQUIRED UNLESS other fields specified or detect_flag=N
                ERR32(e)
            Case Else

        End Select
    End Sub
    ''' <summary>
    ''' This handler repeats the CheckTestResultQC cases one for one, but checks the dates against
    ''' VI_Samples_v1. A change to the checks in either handler usually needs the same change in the other.
    ''' </summary>
    Private Sub CheckVITestResultQC(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim ColumnName As String = e.Column.ColumnName.ToLower()
        Select Case ColumnName
            Case "cas_rn"
                LookupChemicalName(e)
            Case "critical_value"
                ERR03(e)
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, VISmp_TrsQc)

            Case "minimum_detectable_conc"
                ERR03(e)
            Case "prep_date" 'added 20171219
                ERR08_09_10(e, e.Column.ColumnName, VISmp_TrsQc)
            Case "leachate_date" 'added 20180112
                ERR08_09_10(e, e.Column.ColumnName, VISmp_TrsQc)
            Case "result_value"
                ERR22(e)
            Case "detect_flag"
                ERR22(e)
                ERR23(e)
            Case "reporting_detection_limit"
                ERR03(e)
                ERR23(e)
            Case "analysis_location",
                "lab_name_code",
                "qc_level",
                "lab_sample_id",
                "lab_matrix_code",
                "dilution_factor"
                ERR25(e)
            Case "interpreted_qualifiers" 'added 02072013
                ERR30(e)
                VerifyQualifiers(e) 'Added 20130212
            Case "lab_qualifiers",
            "validator_qualifiers",
            "validated_yn"
                ERR30(e)

            Case "counting_error" 'Added 20180112
                ERR03(e)
                'REQUIRED UNLESS other fields specified or detect_flag=N
                ERR32(e)
            Case "uncertainty" 'Added 20180112
                ERR03(e)
                'REQUIRED UNLESS other fields specified or detect_flag=N
                ERR32(e)
            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' ERR18 is called from all three depth columns, so the unit rule is re-checked whichever value
    ''' is entered first.
    ''' </summary>
    Private Sub CheckWell(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim ColumnName As String = e.Column.ColumnName.ToLower()
        Select Case ColumnName
            Case "sys_loc_code"
                ERR06(e, Location)
            Case "top_casing_elev",
                "depth_of_well",
                "depth_unit"
                ' Any one of top_casing_elev, depth_of_well or depth_unit changing triggers the
                ' same check.
                ERR18(e)
            Case Else

        End Select

    End Sub


#End Region

#End Region

End Class
