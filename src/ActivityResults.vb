''' <summary>
''' What the task module reports back to the activity: its messages by level and whether it
''' succeeded.
''' </summary>
Public Class ActivityResults
    Public ReadOnly Property InformationList As New List(Of String)
    Public ReadOnly Property WarningList As New List(Of String)
    Public ReadOnly Property ErrorList As New List(Of String)
    Public Property Success As Boolean
End Class
