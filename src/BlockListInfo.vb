''' <summary>
''' The "blockListInfo" part of the message sent to the browser: the blocks by block id.
''' </summary>
<JsonObject(NamingStrategyType:=GetType(CamelCaseNamingStrategy))>
Public Class BlockListInfo
    Public Property Blocks As New Dictionary(Of String, BlockInfo)
End Class

''' <summary>
''' What the browser gets for one block: the sites to block or count, its lock, and the state of
''' its allowance or cycle. SetBrowserString fills it.
''' </summary>
<JsonObject(NamingStrategyType:=GetType(CamelCaseNamingStrategy))>
Public Class BlockInfo
    Public Property BlockList As New List(Of String)
    Public Property ExceptionList As New List(Of String)
    Public Property TitleList As New List(Of String)
    Public Property AllowanceUrlList As New List(Of String)
    Public Property AllowanceTitleList As New List(Of String)
    Public Property Lock As String = ""
    Public Property Password As String = ""
    Public Property RandomTextLength As String = ""
    Public Property LockTimeLeft As String = ""
    Public Property Allowance As String = ""
    Public Property AllowanceRemaining As String = ""
    Public Property PomodoroPeriodState As String = ""
    Public Property PomodoroPeriodRemaining As String = ""
End Class
