' Shared enumerations and one structure used across the program: row-edit modes, the database kind
' that picks a provider branch in OrmData, combo, language, condition and data-type codes, and a
' set of grid format strings.
Namespace Common
    Public Enum mDBType
        Add = 0
        Edit = 1
        NORMAL = 2
        NODATA = 3
        EditOnly = 4
        NoDataNoADE = 5
        AbNORMAL = 6
        EditDelete = 7
    End Enum
    ''' <summary>
    ''' OrmData has provider branches only for SqlServer and Sybase; for Access or Oracle its Select
    ''' Case blocks match nothing, so Fill loads nothing and Update ends returning False.
    ''' </summary>
    Public Enum Enm_Db
        SqlServer = 1
        Sybase = 2
        Access = 3
        Oracle = 4
    End Enum
    Public Enum Enm_JCombo As Byte
        Empty = 0
        NotList = 1
        Complete = 2
    End Enum


    Public Enum Enm_Language
        Thai = 1
        English = 2
    End Enum
    <Flags()>
    Public Enum Enm_Condition
        _Empty = 0
        _เท่ากับ = 1
        _มากกว่า = 2
        _มากกว่าเท่ากับ = 3
        _น้อยกว่า = 4
        _น้อยกว่าเท่ากับ = 5
        _ระหว่าง = 6
    End Enum


    Public Enum Enm_DataType
        Empty = 0
        Str = 1
        Num = 2
        DateTime = 3
        Bool = 4
    End Enum
    ''' <summary>
    ''' A value type of public fields, so assigning it copies every field; the strings start as
    ''' Nothing and Dicimal as 0 until set.
    ''' </summary>
    Public Structure Stc_GridFormatString
        Public QtyBom As String
        Public QtyBomStr As String
        Public Qty As String
        Public PriceStr As String
        Public PercenStr As String
        Public IntergerStr As String
        Public Interger As String
        Public Price As String
        Public QtyStr As String
        Public Percen As String
        Public Ddate As String
        Public DdateStr As String
        Public DateTime As String
        Public DateTimeStr As String
        Public Time As String
        Public TimeStr As String
        Public TimeDate As String
        Public TimeDateStr As String
        Public Dicimal As Byte

    End Structure
End Namespace
