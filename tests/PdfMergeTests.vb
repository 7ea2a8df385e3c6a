''' <summary>Tests of the plug-in's designer and server sides, through the host stand-in of stubs/.</summary>
Public Class PdfMergeTests
    ''' <summary>
    ''' Every value differs from the others (2, 1, "shown", 4, 5), so a round trip that swapped two
    ''' properties would fail the comparison.
    ''' </summary>
    Private Shared Function NewProxy() As PdfMergeActivityProxy
        Return New PdfMergeActivityProxy With {.TargetEntry = New EntryInformation82(2), .EntryInformation = New EntryInformation82(1),
            .LicenseDialog = "shown", .StartingPageCount = 4, .PagesAdded = 5}
    End Function

    <Fact>
    Public Sub ToolboxEntryNamesTheActivityAndFindsItsIcon()
        Dim proxyType As Type = GetType(PdfMergeActivityProxy)
        Assert.Equal("PDF Merge", proxyType.GetCustomAttribute(Of DisplayNameAttribute)().DisplayName)
        Assert.Equal("Altador Toolkit", proxyType.GetCustomAttribute(Of CategoryAttribute)().Category)
        Assert.StartsWith("Custom workflow activity to merge PDF", proxyType.GetCustomAttribute(Of DescriptionAttribute)().Description)
        Assert.Equal("LicenseDialog", proxyType.GetCustomAttribute(Of DefaultPropertyAttribute)().Name)
        Assert.Equal({"pdf", "merge"}, proxyType.GetCustomAttribute(Of ActivityKeywordsAttribute)().Keywords)
        Using stream As Stream = proxyType.Assembly.GetManifestResourceStream(proxyType.GetCustomAttribute(Of DynamicActivityImageAttribute)().ImageName)
            Assert.Equal(16, New Drawing.Icon(stream).Width)
        End Using
    End Sub

    <Fact>
    Public Sub PropertyPaneChangeNotifiesTheWorkflowOnlyWhenTheValueDiffers()
        Dim workflow As New Workflow()
        Dim changes As New List(Of String)
        AddHandler workflow.ActivityPropertyChanged, Sub(sender, e) changes.Add(e.PropertyName)
        Dim proxy As New PdfMergeActivityProxy()
        proxy.Initialize(workflow)
        ' Two handlers are counted: the test's own and one that the proxy's Initialize adds. After
        ' Uninitialize the count falls back to one.
        Assert.Equal(2, workflow.HandlerCount)
        Assert.Equal({"TargetEntry", "EntryInformation", "LicenseDialog", "StartingPageCount", "PagesAdded"}, proxy.GetPropertyNames().ToArray())

        Dim entry As New EntryInformation82(1)
        ' The same instance is set twice. Both calls return True, but only the first differs by
        ' Equals and raises a change, so changes below holds each name once.
        Assert.True(proxy.SetProperty("TargetEntry", entry))
        Assert.True(proxy.SetProperty("TargetEntry", entry))
        Assert.True(proxy.SetProperty("PagesAdded", 3))
        Assert.True(proxy.SetProperty("PagesAdded", 3))
        Assert.Same(entry, proxy.GetProperty("TargetEntry"))
        Assert.Equal(3, proxy.GetProperty("PagesAdded"))
        Assert.Equal({"TargetEntry", "PagesAdded"}, changes.ToArray())

        ' False is returned only for an unknown name; a value of the wrong type makes SetProperty
        ' throw InvalidCastException instead.
        Assert.False(proxy.SetProperty("Unknown", 1))
        Assert.Throws(Of InvalidCastException)(Sub() proxy.SetProperty("StartingPageCount", "many"))
        proxy.Uninitialize(workflow)
        Assert.Equal(1, workflow.HandlerCount)
    End Sub

    <Fact>
    Public Sub LicenseDialogEditControlShowsTheLicenceStatus()
        Dim controlType As Type = GetType(PdfMergeActivityProxy).GetProperty("LicenseDialog").GetCustomAttribute(Of CustomEditControlAttribute)().ControlType
        Using control = CType(Activator.CreateInstance(controlType), Windows.Forms.Control)
            Assert.Equal("License status: NotValidated", control.Controls(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub SavedActivityLoadsWithTheSameValues()
        Dim loaded As New PdfMergeActivityProxy()
        loaded.Load(NewProxy().Save())
        ' Of Object lets the integer ids and the string be compared in one array.
        Assert.Equal(Of Object)({2, 1, "shown", 4, 5}, {loaded.TargetEntry.Id, loaded.EntryInformation.Id, loaded.LicenseDialog, loaded.StartingPageCount, loaded.PagesAdded})
    End Sub

    <Fact>
    Public Sub ValidationReportsEachEntryThatIsNotSet()
        ' Messages follow GetPropertyNames order and use each property's display name, here Copy
        ' PDF From for TargetEntry and Copy PDF To for EntryInformation.
        Assert.Equal({"Copy PDF From is not set.", "Copy PDF To is not set."}, New PdfMergeActivityProxy().Validate().ToArray())
        Assert.Empty(NewProxy().Validate())
    End Sub

    <Fact>
    Public Sub PublishSetsEachValueOnTheRuntimeActivity()
        Dim activity = CType(ActivityPublisher.Publish(NewProxy()), PdfMergeActivity)
        Assert.Equal(Of Object)({2, 1, "shown", 4, 5}, {activity.TargetEntry.Id, activity.EntryInformation.Id, activity.LicenseDialog, activity.StartingPageCount, activity.PagesAdded})
    End Sub

    <Fact>
    Public Sub RunStopsAtTheLicenceCheckAndLeavesTheTargetUnchanged()
        ' A fresh temporary folder serves as the repository; 1.pdf and 2.pdf become entries 1 and
        ' 2, the ids that NewProxy uses.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim pdf As Byte()
        Using stream As New MemoryStream(), document As New iTextSharp.text.Document()
            iTextSharp.text.pdf.PdfWriter.GetInstance(document, stream)
            document.Open()
            document.Add(New iTextSharp.text.Paragraph("page"))
            document.Close()
            ' MemoryStream.ToArray still works after the stream has been closed.
            pdf = stream.ToArray()
        End Using
        File.WriteAllBytes(Path.Combine(folder, "1.pdf"), pdf)
        File.WriteAllBytes(Path.Combine(folder, "2.pdf"), pdf)

        Dim activity = CType(ActivityPublisher.Publish(NewProxy()), PdfMergeActivity)
        activity.Execute(New ActivityExecutionContext(folder))
        ' The licence check fails before any PDF work. Only the error is tracked, both page counts
        ' end at 0 though NewProxy published 4 and 5, and entry 1 keeps its original bytes.
        Assert.Equal({"Error: This activity is not licensed or the evaluation period is over."}, activity.TrackedMessages.ToArray())
        Assert.Equal({0, 0}, {activity.StartingPageCount, activity.PagesAdded})
        Assert.Equal(pdf, File.ReadAllBytes(Path.Combine(folder, "1.pdf")))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ResolverAnswersOnlyTheLicensingLibraryFromItsEmbeddedCopy()
        ' The resolver is called directly with no sender. The licensing name yields an assembly
        ' that contains CryptoLicense, while the PDF library's name yields Nothing.
        Dim licensing As Assembly = PdfMergeActivity.CurrentDomain_AssemblyResolve(Nothing, New ResolveEventArgs("LogicNP.CryptoLicensing, Version=1.0.0.0"))
        Assert.NotNull(licensing.GetType("LogicNP.CryptoLicensing.CryptoLicense"))
        Assert.Null(PdfMergeActivity.CurrentDomain_AssemblyResolve(Nothing, New ResolveEventArgs("iTextSharp.LGPLv2.Core")))
    End Sub
End Class
