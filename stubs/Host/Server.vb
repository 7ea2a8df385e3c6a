' Stand-in for the workflow server's SDK and engine: what the server does for a custom task
' activity (running its task module on the repository the execution context names, handing the
' results to ProcessResults, and keeping the tracked messages). It is not the host.
Namespace Global.System.Workflow.ComponentModel
    Public Class ActivityExecutionContext
        Public Sub New(repository As String)
            Me.Repository = repository
        End Sub

        Public ReadOnly Property Repository As String
    End Class
End Namespace

Namespace Global.Laserfiche.Custom.Activities
    Public Class EntryInformation82
        Public Sub New(id As Integer)
            Me.Id = id
        End Sub

        Public ReadOnly Property Id As Integer
    End Class

    Public Class CustomTaskOptions
        Public Property PrimaryEntry As EntryInformation82
        Public Property SecondEntry As EntryInformation82
        Public Property AuthenticationInformation As String
    End Class

    Public Class CustomTaskResults
        Public Sub New(resultObjects As List(Of Object))
            Me.ResultObjects = resultObjects
        End Sub

        Public ReadOnly Property ResultObjects As List(Of Object)

        Public Function GetFirstResult(Of T)() As T
            Return ResultObjects.OfType(Of T)().FirstOrDefault()
        End Function
    End Class

    Public Class ConnectionWrapper
        Implements IDisposable

        Public Sub New(repository As String)
            Database = New LFDatabase(repository)
        End Sub

        Public ReadOnly Property Database As ILFDatabase

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class CustomTaskModuleBase
        Protected MustOverride Sub OnExecute(options As CustomTaskOptions, results As List(Of Object))

        Friend Sub Execute(options As CustomTaskOptions, results As List(Of Object))
            OnExecute(options, results)
        End Sub

        Protected Function OpenConnection90(authenticationInformation As String) As ConnectionWrapper
            Return New ConnectionWrapper(authenticationInformation)
        End Function
    End Class

    ''' <summary>Base of a task activity on two entries: EntryInformation is the primary one.</summary>
    Public MustInherit Class CustomDoubleEntryTaskActivity
        Public Property TargetEntry As EntryInformation82
        Public Property EntryInformation As EntryInformation82

        ''' <summary>Every tracked message, behind its level, for the host to read.</summary>
        Public ReadOnly Property TrackedMessages As New List(Of String)

        Public MustOverride ReadOnly Property TaskModuleType As Type

        Protected Overridable ReadOnly Property IsLongRunning As Boolean
            Get
                Return False
            End Get
        End Property

        Protected MustOverride Sub SetTaskOptions(executionContext As ActivityExecutionContext, options As CustomTaskOptions)

        Protected MustOverride Sub ProcessResults(executionContext As ActivityExecutionContext, results As CustomTaskResults)

        Protected Sub TrackInformation(message As String)
            TrackedMessages.Add("Information: " & message)
        End Sub

        Protected Sub TrackWarning(message As String)
            TrackedMessages.Add("Warning: " & message)
        End Sub

        Protected Sub TrackError(message As String)
            TrackedMessages.Add("Error: " & message)
        End Sub

        ''' <summary>The host's part: runs the task module and hands its results to ProcessResults.</summary>
        Public Sub Execute(executionContext As ActivityExecutionContext)
            Dim options As New CustomTaskOptions With {.PrimaryEntry = EntryInformation, .SecondEntry = TargetEntry, .AuthenticationInformation = executionContext.Repository}
            SetTaskOptions(executionContext, options)
            Dim results As New List(Of Object)
            CType(Activator.CreateInstance(TaskModuleType), CustomTaskModuleBase).Execute(options, results)
            ProcessResults(executionContext, New CustomTaskResults(results))
        End Sub
    End Class
End Namespace
