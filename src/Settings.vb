''' <summary>
''' The settings row of data-app.db, read by LoadSettings with Json.NET. Blocks is keyed by block
''' id; loadSettings holds the global flags and Additional the app state. Every value is text, as
''' the module compares and pastes them as strings.
''' </summary>
Public Class Settings
    Public Property Blocks As New Dictionary(Of String, BlockSettings)
    Public Property loadSettings As New GlobalSettings
    Public Property Additional As New AdditionalSettings
End Class

Public Class GlobalSettings
    Public Property BlockAllowance As String = "false"
    Public Property PasswordStrict As String = "false"
    Public Property Password As String = ""
    Public Property StatsEnabled As String = "false"
    Public Property StatsEnabledIncognito As String = "false"
    Public Property StatsStrict As String = "false"
    Public Property BlockEmbedded As String = "false"
    Public Property BlockCharity As String = "false"
    Public Property BlockInactive As String = "false"
    Public Property ForceAllowFile As String = "false"
End Class

Public Class AdditionalSettings
    Public Property Paused As String = "false"
    Public Property ProStatus As String = "free"
End Class

''' <summary>
''' One block definition. The formats of StartTime, PomodoroTime, Break, Lock and Window are
''' described where SetBrowserString reads them.
''' </summary>
Public Class BlockSettings
    Public Property Enabled As String = "false"
    Public Property Users As String = "all"
    Public Property CustomUsers As New List(Of String)
    Public Property Type As String = "continuous"
    Public Property StartTime As String = ""
    Public Property PomodoroTime As String = ""
    Public Property Break As String = "none"
    Public Property Schedule As New List(Of ScheduleEntry)
    Public Property Lock As String = "none"
    Public Property Window As String = ""
    Public Property Password As String = ""
    Public Property RandomTextLength As String = ""
    Public Property Web As New List(Of String)
    Public Property Exceptions As New List(Of String)
    Public Property Apps As New List(Of String)
End Class

''' <summary>
''' StartTime is "weekday,hour,minute" and EndTime "x,hour,minute".
''' </summary>
Public Class ScheduleEntry
    Public Property StartTime As String = ""
    Public Property EndTime As String = ""
    Public Property Break As String = "none"
End Class
