''' <summary>
''' Does the host's part for the plug-in, through the stand-ins of stubs/: lists the toolbox entry,
''' edits, saves, loads and validates the activity in a workflow, publishes it and runs it on a
''' repository folder. With --window it shows the toolbox icon and the License Dialog edit control.
''' </summary>
Module Program
    ''' <summary>
    ''' Exit codes: 2 when no argument is given, 1 when the loaded activity fails validation, 0
    ''' after the window closes or the run finishes.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: PdfMergeExample <repository folder> [<Copy PDF From id>] [<Copy PDF To id>] | --window")
            Return 2
        End If
        ' Each toolbox line reads an attribute from the proxy type; if one is absent,
        ' GetCustomAttribute returns Nothing and the member access on it throws.
        Dim proxyType As Type = GetType(PdfMergeActivityProxy)
        Console.WriteLine("Toolbox: {0} in {1}: {2}", proxyType.GetCustomAttribute(Of DisplayNameAttribute)().DisplayName,
                          proxyType.GetCustomAttribute(Of CategoryAttribute)().Category, proxyType.GetCustomAttribute(Of DescriptionAttribute)().Description)
        Console.WriteLine("Keywords: " & String.Join(", ", proxyType.GetCustomAttribute(Of ActivityKeywordsAttribute)().Keywords))
        Dim imageName As String = proxyType.GetCustomAttribute(Of DynamicActivityImageAttribute)().ImageName
        Dim icon As New Icon(proxyType.Assembly.GetManifestResourceStream(imageName))
        Console.WriteLine("Icon: {0}, {1}x{2}", imageName, icon.Width, icon.Height)

        ' --window is recognised only as the first argument, after the toolbox lines are printed,
        ' and it skips the whole workflow run.
        If args(0) = "--window" Then
            Dim form As New Form With {.Text = "PDF Merge"}
            Dim control = CType(Activator.CreateInstance(proxyType.GetProperty("LicenseDialog").GetCustomAttribute(Of CustomEditControlAttribute)().ControlType), Control)
            control.Dock = DockStyle.Fill
            form.Controls.Add(control)
            ' Added after the Fill control, the picture box is docked first and takes the top
            ' strip; the licence control fills what is left.
            form.Controls.Add(New PictureBox With {.Image = icon.ToBitmap(), .Dock = DockStyle.Top})
            Application.Run(form)
            Return 0
        End If

        Dim workflow As New Workflow()
        AddHandler workflow.ActivityPropertyChanged, Sub(sender, e) Console.WriteLine("Changed: " & e.PropertyName)
        Dim proxy As New PdfMergeActivityProxy()
        proxy.Initialize(workflow)
        Dim id As Integer
        ' A missing or non-numeric id leaves that entry unset, so Validate below reports it and
        ' Main returns 1.
        If args.Length > 1 AndAlso Integer.TryParse(args(1), id) Then proxy.SetProperty("TargetEntry", New EntryInformation82(id))
        If args.Length > 2 AndAlso Integer.TryParse(args(2), id) Then proxy.SetProperty("EntryInformation", New EntryInformation82(id))
        proxy.Uninitialize(workflow)
        ' The run goes through a Save and Load round trip into a fresh proxy, so only what
        ' survives the XML is validated and published.
        Dim xml As String = proxy.Save()
        Console.WriteLine(xml)

        Dim loaded As New PdfMergeActivityProxy()
        loaded.Load(xml)
        Dim errors As ValidationErrorCollection = loaded.Validate()
        For Each message As String In errors
            Console.WriteLine("Validation: " & message)
        Next
        If errors.Count > 0 Then Return 1

        Dim activity = CType(ActivityPublisher.Publish(loaded), CustomDoubleEntryTaskActivity)
        activity.Execute(New ActivityExecutionContext(args(0)))
        For Each message As String In activity.TrackedMessages
            Console.WriteLine(message)
        Next
        ' Each proxy property marked with AdvertiseToken is read by the same name from the runtime
        ' activity; a name missing there makes GetProperty return Nothing and the call throw.
        For Each tokenProperty As PropertyInfo In proxyType.GetProperties().Where(Function(p) p.IsDefined(GetType(AdvertiseTokenAttribute)))
            Console.WriteLine("Token {0}: {1}", tokenProperty.GetCustomAttribute(Of AdvertiseTokenAttribute)().TokenName, activity.GetType().GetProperty(tokenProperty.Name).GetValue(activity))
        Next
        Return 0
    End Function
End Module
