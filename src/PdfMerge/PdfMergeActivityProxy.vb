Imports System.Collections.ObjectModel
Imports System.Xml
Imports Laserfiche.Custom.Activities
Imports Laserfiche.Custom.Activities.Design
Imports Laserfiche.Workflow.ComponentModel
Imports Laserfiche.Workflow.ComponentModel.DesignTime
Imports System.ComponentModel


Namespace PdfMerge
''' <summary>
''' ActivityType links this proxy to PdfMergeActivity. Publish assigns values to that class by
''' property name, so each name here must match a property declared there.
''' </summary>
<ActivityType(GetType(PdfMergeActivity))>
<Category("Altador Toolkit")>
<DisplayName("PDF Merge")>
<Description("Custom workflow activity to merge PDF attachments into a single PDF. Version 10.0.2  Copyright 2013-2020 Altador LLC")>
<DefaultProperty(PdfMergeActivityProxy.LicenseDialogPropertyName)>
<ActivityKeywords("pdf", "merge")>
<DynamicActivityImage("PdfMerge.ico", True)>
Public Class PdfMergeActivityProxy
    Inherits CustomDoubleEntryActivityProxy
    Implements IWorkflowNotifyTarget

    ''' <summary>
    ''' These constants must spell the runtime property names exactly. They drive GetProperty,
    ''' SetProperty, Publish, serialization and validation alike.
    ''' </summary>
    Protected Friend Const LicenseDialogPropertyName As String = "LicenseDialog"
    Protected Const StartingPageCountPropertyName As String = "StartingPageCount"
    Protected Const PagesAddedPropertyName As String = "PagesAdded"

    ''' <summary>
    ''' When overridden in a derived class, initializes a new instance of your system activity proxy class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Override this class to retitle this property when used in this custom activity.
    ''' </summary>
    <DisplayName("Copy PDF From")>
    <SortIndex(10)>
    <AllowBinding(True)>
    <UseDefaultEntrySelectionEditControl>
    Public Overrides Property TargetEntry As EntryInformation82
        Get
            Return MyBase.TargetEntry
        End Get
        Set(value As EntryInformation82)
            MyBase.TargetEntry = value
        End Set
    End Property

    ''' <summary>
    ''' Override this class to retitle this property when used in this custom activity. 
    ''' </summary>
    <DisplayName("Copy PDF To")>
    <SortIndex(20)>
    <AllowBinding(True)>
    <UseDefaultEntrySelectionEditControl>
    Public Overrides Property EntryInformation As EntryInformation82
        Get
            Return MyBase.EntryInformation
        End Get
        Set(value As EntryInformation82)
            MyBase.EntryInformation = value
        End Set
    End Property

    Private _LicenseDialog As Object = Nothing
    <DisplayName("License Dialog")>
    <SortIndex(82)>
    <CustomEditControl(GetType(LicenseControl))>
    Public Property LicenseDialog As Object
        Get
            Return Me._LicenseDialog
        End Get
        Set(value As Object)
            ' Shared Equals handles Nothing on either side. Change notification fires only when
            ' the value really differs, so repeated assignments from the designer raise no events.
            If Not Equals(Me._LicenseDialog, value) Then
                Dim oldValue As Object = Me._LicenseDialog
                Me._LicenseDialog = value
                Me.OnPropertyChanged(LicenseDialogPropertyName, oldValue, value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Hidden from the property grid and advertised as a token, so later activities can read the
    ''' value filled in after the run instead of the user editing it.
    ''' </summary>
    Private _StartingPageCount As Integer = 0
    <DisplayName("Starting Page Count")>
    <SortIndex(84)>
    <Browsable(False)>
    <NumericUpDown(GetType(Integer))>
    <AdvertiseToken("Starting Page Count")>
    Public Property StartingPageCount As Integer
        Get
            Return Me._StartingPageCount
        End Get
        Set(value As Integer)
            If Not Me._StartingPageCount.Equals(value) Then
                Dim oldValue As Integer = Me._StartingPageCount
                Me._StartingPageCount = value
                Me.OnPropertyChanged(StartingPageCountPropertyName, oldValue, value)
            End If
        End Set
    End Property

    Private _PagesAdded As Integer = 0
    <DisplayName("Pages Added")>
    <SortIndex(86)>
    <Browsable(False)>
    <NumericUpDown(GetType(Integer))>
    <AdvertiseToken("Pages Added")>
    Public Property PagesAdded As Integer
        Get
            Return Me._PagesAdded
        End Get
        Set(value As Integer)
            If Not Me._PagesAdded.Equals(value) Then
                Dim oldValue As Integer = Me._PagesAdded
                Me._PagesAdded = value
                Me.OnPropertyChanged(PagesAddedPropertyName, oldValue, value)
            End If
        End Set
    End Property


#Region "IWorkflowNotifyTarget Members"

    Public Overridable Sub OnActivityAdded(workflow As IWorkflow, activity As IActivityProxyEx) Implements IWorkflowNotifyTarget.OnActivityAdded
    End Sub


    Public Overridable Sub OnActivityMoved(workflow As IWorkflow, activity As IActivityProxyEx, previousParent As ICompositeActivityProxyEx, previousIndex As Integer) Implements IWorkflowNotifyTarget.OnActivityMoved
    End Sub


    Public Overridable Sub OnActivityRemoved(workflow As IWorkflow, activity As IActivityProxyEx, previousParent As ICompositeActivityProxyEx, previousIndex As Integer) Implements IWorkflowNotifyTarget.OnActivityRemoved
    End Sub


    Public Overridable Sub OnActivityCopied(workflow As IWorkflow, source As IActivityProxyEx, copy As IActivityProxyEx) Implements IWorkflowNotifyTarget.OnActivityCopied
    End Sub


    Public Overridable Sub OnActivityUpdated(workflow As IWorkflow, activity As IActivityProxyEx, reason As String) Implements IWorkflowNotifyTarget.OnActivityUpdated
    End Sub

#End Region

    ''' <summary>
    ''' When overridden in a derived class, initializes the activity with information from the workflow.
    ''' </summary>
    ''' <param name="workflow">Workflow instance.</param>
    Public Overrides Sub Initialize(workflow As IWorkflow)
        MyBase.Initialize(workflow)
        ' Initialize can be called with no workflow, so the handler is attached only when one
        ' exists.
        If Not Equals(workflow, Nothing) Then
            AddHandler workflow.ActivityPropertyChanged, AddressOf Workflow_ActivityPropertyChanged
        End If
    End Sub


    ''' <summary>
    ''' When overridden in a derived class, un-initializes the activity from the workflow.
    ''' </summary>
    ''' <param name="workflow">Current workflow instance.</param>
    Public Overrides Sub Uninitialize(workflow As IWorkflow)
        MyBase.Uninitialize(workflow)
        If Not Equals(workflow, Nothing) Then
            ' Must remove the same handler that Initialize added. An unpaired subscription would
            ' keep this proxy referenced by the workflow's event.
            RemoveHandler workflow.ActivityPropertyChanged, AddressOf Workflow_ActivityPropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' When overridden in a derived class, returns a list of the activity's property names.
    ''' </summary>
    ''' <returns>List of the activity's property names</returns>
    Public Overrides Function GetPropertyNames() As ReadOnlyCollection(Of String)
        ' Appends this activity's three names to the base list. Every name added here needs a
        ' matching case in GetProperty and SetProperty.
        Return New List(Of String)(MyBase.GetPropertyNames()) From {
            LicenseDialogPropertyName, StartingPageCountPropertyName, PagesAddedPropertyName
        }.AsReadOnly()
    End Function

    ''' <summary>
    ''' When override in a derived class, returns the value of a designer property.
    ''' </summary>
    ''' <param name="propertyName">Name of designer property.</param>
    ''' <returns>Value of the designer property.</returns>
    Public Overrides Function GetProperty(propertyName As String) As Object
        Select Case propertyName
            Case LicenseDialogPropertyName
                Return Me.LicenseDialog
            Case StartingPageCountPropertyName
                Return StartingPageCount
            Case PagesAddedPropertyName
                Return PagesAdded
            Case Else
                Return MyBase.GetProperty(propertyName)
        End Select
    End Function

    ''' <summary>
    ''' When override in a derived class, sets the value of a designer property.
    ''' </summary>
    ''' <param name="propertyName">Name of designer property.</param>
    ''' <param name="value">Property value to set.</param>
    Public Overrides Function SetProperty(propertyName As String, value As Object) As Boolean
        Select Case propertyName
            Case LicenseDialogPropertyName
                Me.LicenseDialog = value
                Return True
            Case StartingPageCountPropertyName
                ' CInt turns Nothing into 0 and throws for values that cannot convert to Integer.
                StartingPageCount = CInt(value)
                Return True
            Case PagesAddedPropertyName
                PagesAdded = CInt(value)
                Return True
            Case Else
                ' Names not handled here go to the base class, which owns the entry properties.
                Return MyBase.SetProperty(propertyName, value)
        End Select
    End Function

    ''' <summary>
    ''' When implemented in a derived class, publishes non-designer typed properties (used during execution).
    ''' </summary>
    ''' <param name="publisher">Proxy to workflow instance.</param>
    Public Overrides Sub Publish(publisher As IWorkflowProxyPublisher)
        ' The base publishes its own properties first. The three assignments after it copy the
        ' designer values onto the runtime activity's like-named properties.
        MyBase.Publish(publisher)
        publisher.AssignToProperty(Me, LicenseDialogPropertyName, Me.LicenseDialog)
        publisher.AssignToProperty(Me, StartingPageCountPropertyName, StartingPageCount)
        publisher.AssignToProperty(Me, PagesAddedPropertyName, PagesAdded)
    End Sub


    ''' <summary>
    ''' When overridden in a derived class, reads the current state of the activity from the specified System.Xml.XmlReader object.
    ''' </summary>
    ''' <param name="reader">System.Xml.XmlReader that reads the string representation of the object.</param>
    Protected Overrides Sub ReadProperties(reader As XmlReader)
        MyBase.ReadProperties(reader)
        ' Reads the three values in the same order WriteProperties writes them. When adding a
        ' property, update both methods together.
        Me.LicenseDialog = PropertySerializer.Deserialize(Of Object)(reader, LicenseDialogPropertyName)
        StartingPageCount = PropertySerializer.Deserialize(Of Integer)(reader, StartingPageCountPropertyName)
        PagesAdded = PropertySerializer.Deserialize(Of Integer)(reader, PagesAddedPropertyName)
    End Sub

    ''' <summary>
    ''' When implemented in a derived class, writes the state of the activity to the specified System.Xml.XmlWriter object.
    ''' </summary>
    ''' <param name="writer">System.Xml.XmlWriter that writes the string representation of the object.</param>
    Protected Overrides Sub WriteProperties(writer As XmlWriter)
        MyBase.WriteProperties(writer)
        PropertySerializer.Serialize(Of Object)(Me.LicenseDialog, writer, LicenseDialogPropertyName)
        PropertySerializer.Serialize(Of Integer)(StartingPageCount, writer, StartingPageCountPropertyName)
        PropertySerializer.Serialize(Of Integer)(PagesAdded, writer, PagesAddedPropertyName)
    End Sub


    ''' <summary>
    ''' When overridden in a derived class, validates the values of all the properties.  The Initialize method should be called before
    ''' calling this method so that all properties and values are accessible. Property error checking that depends on the value of 
    ''' other properties can be done here. Validation results are added to the collection and returned to the caller.
    ''' </summary>
    ''' <param name="collection">Collection containing the results of the validation.</param>
    Protected Overrides Sub ValidateProperty(propertyName As String, collection As IValidationErrorCollection)
        ' Base validation runs first. Each added property then gets its own overridable hook,
        ' currently with nothing to check.
        MyBase.ValidateProperty(propertyName, collection)
        If propertyName = LicenseDialogPropertyName Then ValidateProperty_LicenseDialog(collection)
        If propertyName = StartingPageCountPropertyName Then ValidateProperty_StartingPageCount(collection)
        If propertyName = PagesAddedPropertyName Then ValidateProperty_PagesAdded(collection)
    End Sub

    Protected Overridable Sub ValidateProperty_LicenseDialog(collection As IValidationErrorCollection)
    End Sub


    Protected Overridable Sub ValidateProperty_StartingPageCount(collection As IValidationErrorCollection)
    End Sub


    Protected Overridable Sub ValidateProperty_PagesAdded(collection As IValidationErrorCollection)
    End Sub

    ''' <summary>
    ''' Intentionally empty. It exists so Initialize and Uninitialize have a handler to attach and
    ''' detach.
    ''' </summary>
    Private Sub Workflow_ActivityPropertyChanged(sender As Object,
                                                 e As Laserfiche.Workflow.ComponentModel.PropertyChangedEventArgs)
    End Sub
End Class
End Namespace
