' Stand-in for the workflow designer's SDK and for what the designer itself does for an activity
' proxy: change notification through the workflow, save and load, validation, and publishing onto
' the runtime activity. It is not the host; it holds only what the plug-in and its start call.

Namespace Global.Laserfiche.Workflow.ComponentModel
    Public Class PropertyChangedEventArgs
        Inherits EventArgs

        Public Sub New(propertyName As String, oldValue As Object, newValue As Object)
            Me.PropertyName = propertyName
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub

        Public ReadOnly Property PropertyName As String
        Public ReadOnly Property OldValue As Object
        Public ReadOnly Property NewValue As Object
    End Class

    Public Interface IWorkflow
        Event ActivityPropertyChanged As EventHandler(Of PropertyChangedEventArgs)
        Sub RaiseActivityPropertyChanged(activity As Object, e As PropertyChangedEventArgs)
    End Interface

    Public Interface IActivityProxyEx
    End Interface

    Public Interface ICompositeActivityProxyEx
        Inherits IActivityProxyEx
    End Interface

    Public Interface IWorkflowNotifyTarget
        Sub OnActivityAdded(workflow As IWorkflow, activity As IActivityProxyEx)
        Sub OnActivityMoved(workflow As IWorkflow, activity As IActivityProxyEx, previousParent As ICompositeActivityProxyEx, previousIndex As Integer)
        Sub OnActivityRemoved(workflow As IWorkflow, activity As IActivityProxyEx, previousParent As ICompositeActivityProxyEx, previousIndex As Integer)
        Sub OnActivityCopied(workflow As IWorkflow, source As IActivityProxyEx, copy As IActivityProxyEx)
        Sub OnActivityUpdated(workflow As IWorkflow, activity As IActivityProxyEx, reason As String)
    End Interface

    Public Interface IWorkflowProxyPublisher
        Sub AssignToProperty(proxy As Object, propertyName As String, value As Object)
    End Interface

    Public Interface IValidationErrorCollection
        Sub Add(message As String)
    End Interface

    ''' <summary>The designer's workflow: it tells its listeners of every property change.</summary>
    Public Class Workflow
        Implements IWorkflow

        Public Event ActivityPropertyChanged As EventHandler(Of PropertyChangedEventArgs) Implements IWorkflow.ActivityPropertyChanged

        Public ReadOnly Property HandlerCount As Integer
            Get
                Return If(ActivityPropertyChangedEvent?.GetInvocationList().Length, 0)
            End Get
        End Property

        Public Sub RaiseActivityPropertyChanged(activity As Object, e As PropertyChangedEventArgs) Implements IWorkflow.RaiseActivityPropertyChanged
            RaiseEvent ActivityPropertyChanged(activity, e)
        End Sub
    End Class

    Public Class ValidationErrorCollection
        Inherits List(Of String)
        Implements IValidationErrorCollection

        Public Shadows Sub Add(message As String) Implements IValidationErrorCollection.Add
            MyBase.Add(message)
        End Sub
    End Class
End Namespace

Namespace Global.Laserfiche.Workflow.ComponentModel.DesignTime
    Public Class SortIndexAttribute
        Inherits Attribute

        Public Sub New(index As Integer)
        End Sub
    End Class

    Public Class AllowBindingAttribute
        Inherits Attribute

        Public Sub New(allow As Boolean)
        End Sub
    End Class

    Public Class NumericUpDownAttribute
        Inherits Attribute

        Public Sub New(valueType As Type)
        End Sub
    End Class

    Public Class AdvertiseTokenAttribute
        Inherits Attribute

        Public Sub New(tokenName As String)
            Me.TokenName = tokenName
        End Sub

        Public ReadOnly Property TokenName As String
    End Class
End Namespace

Namespace Global.Laserfiche.Custom.Activities.Design
    Public Class ActivityTypeAttribute
        Inherits Attribute

        Public Sub New(activityType As Type)
            Me.ActivityType = activityType
        End Sub

        Public ReadOnly Property ActivityType As Type
    End Class

    Public Class ActivityKeywordsAttribute
        Inherits Attribute

        Public Sub New(ParamArray keywords As String())
            Me.Keywords = keywords
        End Sub

        Public ReadOnly Property Keywords As String()
    End Class

    ''' <summary>Names the toolbox image: with embedded True, a resource of the plug-in assembly.</summary>
    Public Class DynamicActivityImageAttribute
        Inherits Attribute

        Public Sub New(imageName As String, embedded As Boolean)
            Me.ImageName = imageName
        End Sub

        Public ReadOnly Property ImageName As String
    End Class

    Public Class UseDefaultEntrySelectionEditControlAttribute
        Inherits Attribute
    End Class

    Public Class CustomEditControlAttribute
        Inherits Attribute

        Public Sub New(controlType As Type)
            Me.ControlType = controlType
        End Sub

        Public ReadOnly Property ControlType As Type
    End Class

    Public NotInheritable Class PropertySerializer
        Public Shared Sub Serialize(Of T)(value As T, writer As XmlWriter, propertyName As String)
            writer.WriteStartElement(propertyName)
            If value IsNot Nothing Then writer.WriteString(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            writer.WriteEndElement()
        End Sub

        ''' <summary>Reads the element that Serialize wrote; an empty one gives Nothing.</summary>
        Public Shared Function Deserialize(Of T)(reader As XmlReader, propertyName As String) As T
            reader.MoveToContent()
            If reader.IsEmptyElement Then
                reader.ReadStartElement(propertyName)
                Return Nothing
            End If
            Return CType(Convert.ChangeType(reader.ReadElementContentAsString(propertyName, ""), GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function
    End Class

    ''' <summary>Base of an activity proxy with two entry properties.</summary>
    Public MustInherit Class CustomDoubleEntryActivityProxy
        Private Const TargetEntryPropertyName As String = "TargetEntry"
        Private Const EntryInformationPropertyName As String = "EntryInformation"
        Private _workflow As IWorkflow
        Private _targetEntry As EntryInformation82
        Private _entryInformation As EntryInformation82

        Public Overridable Property TargetEntry As EntryInformation82
            Get
                Return _targetEntry
            End Get
            Set(value As EntryInformation82)
                If Not Equals(_targetEntry, value) Then
                    Dim oldValue As EntryInformation82 = _targetEntry
                    _targetEntry = value
                    OnPropertyChanged(TargetEntryPropertyName, oldValue, value)
                End If
            End Set
        End Property

        Public Overridable Property EntryInformation As EntryInformation82
            Get
                Return _entryInformation
            End Get
            Set(value As EntryInformation82)
                If Not Equals(_entryInformation, value) Then
                    Dim oldValue As EntryInformation82 = _entryInformation
                    _entryInformation = value
                    OnPropertyChanged(EntryInformationPropertyName, oldValue, value)
                End If
            End Set
        End Property

        Public Overridable Sub Initialize(workflow As IWorkflow)
            _workflow = workflow
        End Sub

        Public Overridable Sub Uninitialize(workflow As IWorkflow)
            _workflow = Nothing
        End Sub

        Protected Sub OnPropertyChanged(propertyName As String, oldValue As Object, newValue As Object)
            _workflow?.RaiseActivityPropertyChanged(Me, New PropertyChangedEventArgs(propertyName, oldValue, newValue))
        End Sub

        Public Overridable Function GetPropertyNames() As ReadOnlyCollection(Of String)
            Return Array.AsReadOnly({TargetEntryPropertyName, EntryInformationPropertyName})
        End Function

        Public Overridable Function GetProperty(propertyName As String) As Object
            Select Case propertyName
                Case TargetEntryPropertyName
                    Return TargetEntry
                Case EntryInformationPropertyName
                    Return EntryInformation
                Case Else
                    Return Nothing
            End Select
        End Function

        Public Overridable Function SetProperty(propertyName As String, value As Object) As Boolean
            Select Case propertyName
                Case TargetEntryPropertyName
                    TargetEntry = CType(value, EntryInformation82)
                Case EntryInformationPropertyName
                    EntryInformation = CType(value, EntryInformation82)
                Case Else
                    Return False
            End Select
            Return True
        End Function

        Public Overridable Sub Publish(publisher As IWorkflowProxyPublisher)
            publisher.AssignToProperty(Me, TargetEntryPropertyName, TargetEntry)
            publisher.AssignToProperty(Me, EntryInformationPropertyName, EntryInformation)
        End Sub

        Protected Overridable Sub ReadProperties(reader As XmlReader)
            TargetEntry = ReadEntry(reader, TargetEntryPropertyName)
            EntryInformation = ReadEntry(reader, EntryInformationPropertyName)
        End Sub

        Private Shared Function ReadEntry(reader As XmlReader, propertyName As String) As EntryInformation82
            Dim id As Object = PropertySerializer.Deserialize(Of Object)(reader, propertyName)
            Return If(id Is Nothing, Nothing, New EntryInformation82(CInt(id)))
        End Function

        Protected Overridable Sub WriteProperties(writer As XmlWriter)
            PropertySerializer.Serialize(TargetEntry?.Id, writer, TargetEntryPropertyName)
            PropertySerializer.Serialize(EntryInformation?.Id, writer, EntryInformationPropertyName)
        End Sub

        ''' <summary>Reports an entry property that is not set, under the name the designer shows.</summary>
        Protected Overridable Sub ValidateProperty(propertyName As String, collection As IValidationErrorCollection)
            If (propertyName = TargetEntryPropertyName OrElse propertyName = EntryInformationPropertyName) AndAlso GetProperty(propertyName) Is Nothing Then
                collection.Add(System.ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).DisplayName & " is not set.")
            End If
        End Sub

        ''' <summary>The host's part: saves the proxy as XML.</summary>
        Public Function Save() As String
            Dim text As New Text.StringBuilder()
            Using writer As XmlWriter = XmlWriter.Create(text, New XmlWriterSettings With {.OmitXmlDeclaration = True, .Indent = True})
                writer.WriteStartElement("Activity")
                WriteProperties(writer)
                writer.WriteEndElement()
            End Using
            Return text.ToString()
        End Function

        ''' <summary>The host's part: loads the proxy from the XML that Save wrote.</summary>
        Public Sub Load(xml As String)
            Using reader As XmlReader = XmlReader.Create(New StringReader(xml))
                reader.ReadStartElement("Activity")
                ReadProperties(reader)
            End Using
        End Sub

        ''' <summary>The host's part: validates every property of the proxy.</summary>
        Public Function Validate() As ValidationErrorCollection
            Dim errors As New ValidationErrorCollection()
            For Each propertyName As String In GetPropertyNames()
                ValidateProperty(propertyName, errors)
            Next
            Return errors
        End Function
    End Class

    ''' <summary>The host's part: publishes a proxy onto a new activity of the type ActivityType names.</summary>
    Public Class ActivityPublisher
        Implements IWorkflowProxyPublisher

        Private _activity As Object

        Public Shared Function Publish(proxy As CustomDoubleEntryActivityProxy) As Object
            Dim activityType As Type = CType(Attribute.GetCustomAttribute(proxy.GetType(), GetType(ActivityTypeAttribute)), ActivityTypeAttribute).ActivityType
            Dim publisher As New ActivityPublisher With {._activity = Activator.CreateInstance(activityType)}
            proxy.Publish(publisher)
            Return publisher._activity
        End Function

        Public Sub AssignToProperty(proxy As Object, propertyName As String, value As Object) Implements IWorkflowProxyPublisher.AssignToProperty
            Dim target As Reflection.PropertyInfo = _activity.GetType().GetProperty(propertyName)
            If target Is Nothing Then Throw New MissingMemberException(_activity.GetType().Name, propertyName)
            target.SetValue(_activity, value)
        End Sub
    End Class
End Namespace
