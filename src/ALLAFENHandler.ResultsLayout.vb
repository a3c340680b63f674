' Holds two unrelated pieces: a nested table of named integer positions for a results layout, and
' SampleRecord, which copies seven container, preservation and transport fields from one DataRow.
' The Results_ constants run consecutively from 0 to 94 with no gaps or repeats. SampleRecord is
' filled once by its constructor and then only read through its properties. It keeps DBNull.Value
' for any field whose source column is null, so callers can pass its values straight on as
' database nulls.
Imports EarthSoft.EDP
Imports log4net
Imports EarthSoft.Common.IO
Imports EarthSoft.Common
Imports System.Data.SqlClient

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Private to ALLAFENHandler, so only code inside that partial class can read these names. Each
    ''' constant is one more than the one before it, starting at zero, which suits use as a
    ''' zero-based index into a row of fields.
    ''' </summary>
    Private Class Results_
        ''' <summary>
        ''' Because the values are a gapless sequence, inserting a name in the middle means
        ''' renumbering every constant after it. Any code that indexes by these values then shifts
        ''' along with them.
        ''' </summary>
        Public Const Org_Code As Integer = 0
        Public Const Activity_ID As Integer = 1
        Public Const Characteristic_Name As Integer = 2
        Public Const Method_Speciation As Integer = 3
        Public Const Filtered_Fraction As Integer = 4
        Public Const Result_Detection_Condition As Integer = 5
        Public Const Result_Text As Integer = 6
        Public Const Result_Unit As Integer = 7
        Public Const Result_Qualifier As Integer = 8
        Public Const Result_Status As Integer = 9
        Public Const Result_Type As Integer = 10
        Public Const Result_Comment As Integer = 11
        Public Const Method_Detection_Limit As Integer = 12
        Public Const Lower_Quantification_Limit As Integer = 13
        Public Const Upper_Quantification_Limit As Integer = 14
        Public Const Limit_Comment As Integer = 15
        Public Const Temperature_Basis As Integer = 16
        Public Const Statistical_Basis As Integer = 17
        Public Const Time_Basis As Integer = 18
        Public Const Weight_Basis As Integer = 19
        Public Const Particle_Size_Basis As Integer = 20
        Public Const Precision As Integer = 21
        Public Const Bias As Integer = 22
        Public Const Confidence_Interval As Integer = 23
        Public Const Upper_Confidence_Limit As Integer = 24
        Public Const Lower_Confidence_Limit As Integer = 25
        Public Const Result_Sampling_Point_Name As Integer = 26
        Public Const Result_Depth_Height_Measure As Integer = 27
        Public Const Result_Depth_Height_Measure_Unit As Integer = 28
        Public Const Result_Depth_Altitude_Reference_Point As Integer = 29
        Public Const Analytical_Method_ID As Integer = 30
        Public Const Analytical_Remark As Integer = 31
        Public Const Lab_ID As Integer = 32
        Public Const Lab_Remark_Code As Integer = 33
        Public Const Analysis_Start_Date As Integer = 34
        Public Const Analysis_Start_Time As Integer = 35
        Public Const Analysis_Start_Time_Zone As Integer = 36
        Public Const Lab_Accreditation_Indicator As Integer = 37
        Public Const Lab_Accreditation_Authority_Name As Integer = 38
        Public Const Lab_Batch_ID As Integer = 39
        Public Const Lab_Sample_Preparation_ID As Integer = 40
        Public Const Lab_Sample_Preparation_Start_Date As Integer = 41
        Public Const Lab_Sample_Preparation_Start_Time As Integer = 42
        Public Const Lab_Sample_Preparation_Start_Time_Zone As Integer = 43
        Public Const Dilution_Factor As Integer = 44
        Public Const Num_of_Replicates As Integer = 45
        Public Const Data_Logger_Line_Name As Integer = 46
        Public Const Biological_Intent As Integer = 47
        Public Const Biological_Individual_ID As Integer = 48
        Public Const Subject_Taxon As Integer = 49
        Public Const Unidentified_Species_ID As Integer = 50
        Public Const Tissue_Anatomy As Integer = 51
        Public Const Group_Summary_Count_or_Weight As Integer = 52
        Public Const Group_Summary_Count_or_Weight_Unit As Integer = 53
        Public Const Cell_Form As Integer = 54
        Public Const Cell_Shape As Integer = 55
        Public Const Habit_Name_1 As Integer = 56
        Public Const Habit_Name_2 As Integer = 57
        Public Const Habit_Name_3 As Integer = 58
        Public Const Voltinism As Integer = 59
        Public Const Pollution_Tolerance As Integer = 60
        Public Const Pollution_Tolerance_Scale As Integer = 61
        Public Const Trophic_Level As Integer = 62
        Public Const Functional_Feeding_Group_1 As Integer = 63
        Public Const Functional_Feeding_Group_2 As Integer = 64
        Public Const Functional_Feeding_Group_3 As Integer = 65
        Public Const File_Name_or_Resource_ID As Integer = 66
        Public Const Resource_Date As Integer = 67
        Public Const Resource_Title_Name As Integer = 68
        Public Const Resource_Creator_Name As Integer = 69
        Public Const Resource_Publisher_Name As Integer = 70
        Public Const Resource_Publication_Year As Integer = 71
        Public Const Resource_Volume_Pages As Integer = 72
        Public Const Resource_Subject_Text As Integer = 73
        Public Const Frequency_Class_Descriptor_1 As Integer = 74
        Public Const Frequency_Class_Bounds_Unit_1 As Integer = 75
        Public Const Frequency_Class_Lower_Bound_1 As Integer = 76
        Public Const Frequency_Class_Upper_Bound_1 As Integer = 77
        Public Const Frequency_Class_Descriptor_2 As Integer = 78
        Public Const Frequency_Class_Bounds_Unit_2 As Integer = 79
        Public Const Frequency_Class_Lower_Bound_2 As Integer = 80
        Public Const Frequency_Class_Upper_Bound_2 As Integer = 81
        Public Const Frequency_Class_Descriptor_3 As Integer = 82
        Public Const Frequency_Class_Bounds_Unit_3 As Integer = 83
        Public Const Frequency_Class_Lower_Bound_3 As Integer = 84
        Public Const Frequency_Class_Upper_Bound_3 As Integer = 85
        Public Const Taxonomist_Accreditation_Indicator As Integer = 86
        Public Const Taxonomist_Accreditation_Authority_Name As Integer = 87
        Public Const Result_File_Name As Integer = 88
        Public Const Lab_Reported_Result As Integer = 89
        Public Const Reportable_Result As Integer = 90
        Public Const Source_Flags As Integer = 91
        Public Const Logger_Standard_Difference As Integer = 92
        Public Const Logger_Percent_Error As Integer = 93
        ''' <summary>
        ''' The last and highest position, 94, gives 95 names in all. A new trailing name would take
        ''' 95 without disturbing the rest.
        ''' </summary>
        Public Const Analytical_Method_ID_Context As Integer = 94
    End Class
End Class

''' <summary>
''' Snapshot of container and preservation details taken from a single DataRow. It has no setters,
''' so its values stay as the constructor left them.
''' </summary>
Public Class SampleRecord
    ''' <summary>
    ''' Each field starts as DBNull.Value rather than Nothing, so a null source column reads back as
    ''' DBNull.Value. Callers must test with IsDBNull or compare to DBNull.Value, not test for
    ''' Nothing.
    ''' </summary>
    Private m_container_type As Object = DBNull.Value
    Private m_container_color As Object = DBNull.Value
    Private m_container_size As Object = DBNull.Value
    Private m_container_size_unit As Object = DBNull.Value
    Private m_preservative As Object = DBNull.Value
    Private m_temp_preserve_type As Object = DBNull.Value
    ''' <summary>
    ''' Remark is filled from the Transport_Storage_Description column, not from a column named
    ''' Remark.
    ''' </summary>
    Private m_remark As Object = DBNull.Value

    ''' <summary>
    ''' Typed as Object, so this returns whatever boxed type the DataRow column holds, such as a
    ''' String or a number. Casting is left to the caller.
    ''' </summary>
    Public ReadOnly Property ContainerType() As Object
        Get
            Return m_container_type
        End Get
    End Property

    Public ReadOnly Property ContainerColor() As Object
        Get
            Return m_container_color
        End Get
    End Property

    Public ReadOnly Property ContainerSize() As Object
        Get
            Return m_container_size
        End Get
    End Property

    Public ReadOnly Property ContainerSizeUnit() As Object
        Get
            Return m_container_size_unit
        End Get
    End Property

    ''' <summary>
    ''' Preservative comes from the Chemical_Preservative column.
    ''' </summary>
    Public ReadOnly Property Preservative() As Object
        Get
            Return m_preservative
        End Get
    End Property

    ''' <summary>
    ''' TempPreserveType comes from the Thermal_Preservative column.
    ''' </summary>
    Public ReadOnly Property TempPreserveType() As Object
        Get
            Return m_temp_preserve_type
        End Get
    End Property

    Public ReadOnly Property Remark() As Object
        Get
            Return m_remark
        End Get
    End Property

    ''' <summary>
    ''' The row's table must contain all seven columns read here. DataRow.IsNull(String) throws
    ''' ArgumentException for a column name the table lacks, and a Nothing row fails on the first
    ''' call. Extra columns in the row are ignored.
    ''' </summary>
    Public Sub New(ByVal dr As DataRow)
        ' Each column is copied only when it is not null; otherwise the field keeps its
        ' DBNull.Value default. For example, a row with Container_Type = "Glass" and a null
        ' Container_Color gives ContainerType = "Glass" and ContainerColor = DBNull.Value.
        If Not dr.IsNull("Container_Type") Then
            m_container_type = dr("Container_Type")
        End If
        If Not dr.IsNull("Container_Color") Then
            m_container_color = dr("Container_Color")
        End If
        If Not dr.IsNull("Container_Size") Then
            m_container_size = dr("Container_Size")
        End If
        If Not dr.IsNull("Container_Size_Unit") Then
            m_container_size_unit = dr("Container_Size_Unit")
        End If
        If Not dr.IsNull("Chemical_Preservative") Then
            m_preservative = dr("Chemical_Preservative")
        End If
        If Not dr.IsNull("Thermal_Preservative") Then
            m_temp_preserve_type = dr("Thermal_Preservative")
        End If
        ' This is the last of the seven independent checks. A null in one column never affects the
        ' others, so any mix of present and missing values is accepted.
        If Not dr.IsNull("Transport_Storage_Description") Then
            m_remark = dr("Transport_Storage_Description")
        End If
    End Sub
End Class
