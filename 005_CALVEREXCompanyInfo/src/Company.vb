Imports System.Reflection
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Text.RegularExpressions

Public Class Company

    Enum CompanyEnum
        DRANEREL
        QUATAVEL
        Zalbetor
        TELTAVIO
    End Enum

    Public Const CompanyInUse As CompanyEnum = CompanyEnum.DRANEREL

    Private Const _icon As String = "firespy_green.ico"
    Private Const _backgroundImage As String = "hsibackground.jpg"
    Private Const _splashBackgroundImage As String = "splash.png"


    'Shared Resources
    Public Shared ReadOnly Property PanelTypes() As String()
        Get
            Return New String() {"T2000", "T8000"}
        End Get
    End Property

    Public Const LegalName As String = "Contoso Alarm Inc."
    Public Const FullName As String = "Contoso Alarm"
    Public Const ShortName As String = "Contoso"
    Public Const Abbreviation As String = "dranerel"

    Public Const SalesEmail As String = "sales@contoso.example"
    Public Const TechEmail As String = "techservices@contoso.example"

    Public Const StreetAddress As String = "100 Main Street"
    Public Const CityStateZip As String = "Anytown, IL 00000"
    Public Const Phone As String = "(555) 555-0100"
    Public Const TollFree As String = "(800) 555-0101"
    Public Const Fax As String = "(555) 555-0102"
    Public Const WebURL As String = "www.contoso.example"

    'Shared private members
    Private Shared nsTried As String = ""

    'Private members
    Private mPanelTypes As Collections.ArrayList

    'Public Properties
    Public Shared ReadOnly Property AssemblyName() As String
        Get
            Return My.Application.Info.AssemblyName
        End Get
    End Property

    Public Shared ReadOnly Property Copyright() As String
        Get
            Return My.Application.Info.Copyright
        End Get
    End Property

    Public Shared ReadOnly Property Title() As String
        Get
            Return My.Application.Info.Title
        End Get
    End Property

    Public Shared ReadOnly Property ProductName() As String
        Get
            Return My.Application.Info.ProductName
        End Get
    End Property

    Public Shared ReadOnly Property VersionString() As String
        Get
            Return String.Format("{0}.{1}.{2}.{3}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)
        End Get
    End Property

    Public Shared ReadOnly Property Icon() As Icon
        Get
            Return GetEmbeddedIcon(_icon)
        End Get
    End Property

    Public Shared ReadOnly Property BackgroundImage() As Image
        Get
            Return GetEmbeddedImage(_backgroundImage)
        End Get
    End Property

    Public Shared ReadOnly Property AboutRTF() As Stream
        Get
            Return GetEmbeddedResource("About.rtf")
        End Get
    End Property

    Public Shared ReadOnly Property SplashBackgroundImage() As Image
        Get
            Return GetEmbeddedImage(_splashBackgroundImage)
        End Get
    End Property

    'Public Methods
    Public Shared Function GetNamespace(ByVal assy As Assembly) As String
        Dim retval As String = Nothing
        Dim fullAssyName As String = assy.GetName.FullName

        Dim pattern As String = "(.*)[.].*"
        Dim repl As String = "$1"
        retval = Regex.Replace(fullAssyName, pattern, repl)

        pattern = "(.*?),.*"
        retval = Regex.Replace(fullAssyName, pattern, repl)

        retval = retval.Replace(" ", "_")

        Return retval

    End Function

    'Support routines
    Public Shared Function GetEmbeddedResource(ByVal assy As Assembly, ByVal resourceName As String, ByVal debug As Boolean) As Stream

        Dim retStream As Stream = Nothing

        'GetManifestResourceStream on the assembly from which the stream should come.
        'The resourceName is the string which represents that file and can be deduced by examining the assembly's
        'list of embedded resource files, which can be obtained via 'GetListOfEmbeddedResources'

        Dim ns As String = GetNamespace(assy)

        'nsTried is a comma-separated list of the namespaces already tried.
        If (nsTried & ",").Contains("," & ns & ",") Then
            Trace.WriteLine("The namespace '" & ns & "' has already been tried. Skipping.")
            Return Nothing
        End If
        ' A namespace already searched in this pass is skipped, so when the entry, executing,
        ' calling and defining assemblies share a namespace, it is searched only once.
        nsTried &= "," & ns

        ' Manifest resource names take the form namespace.filename, so "About.rtf" is looked up as
        ' "<ns>.About.rtf".
        Dim fullName As String = ns & "." & resourceName

        Try
            retStream = assy.GetManifestResourceStream(fullName)
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

        ' Listing happens only on the debug pass. It stops at the first name that does not carry
        ' the namespace prefix or that differs only in case, since that entry explains the miss.
        If retStream Is Nothing And debug Then
            Trace.WriteLine("Could not find embedded resource: " & fullName)
            Trace.WriteLine("Listing the embedded resources: ")
            For Each resName As String In GetListOfEmbeddedResources(assy)
                If Not resName.StartsWith(ns) Then
                    Trace.WriteLine(ControlChars.Tab & "(resource list truncated due to the following...)")
                    Trace.WriteLine("The assembly name and root namespace do not appear to match.")
                    Trace.WriteLine("Embedded resource names are based on the root namespace, but the root namespace ")
                    Trace.WriteLine("is set by the Visual Studio setting, not the assembly name.")
                    Trace.WriteLine(ControlChars.Tab & "Expected: " & fullName)
                    Trace.WriteLine(ControlChars.Tab & "Actual  : " & resName)
                    Exit For
                ElseIf resName.ToUpper = fullName.ToUpper Then
                    Trace.WriteLine(ControlChars.Tab & "(resource list truncated due to the following...)")
                    Trace.WriteLine("The names appear to match except for casing. See below.")
                    Trace.WriteLine(ControlChars.Tab & "Expected: " & fullName)
                    Trace.WriteLine(ControlChars.Tab & "Actual  : " & resName)
                    Exit For
                End If
                Trace.WriteLine(ControlChars.Tab & resName)
            Next 'Array entries in the list of resource names.
        End If

        Return retStream
    End Function

    ' returns the output of the requested embedded resource as a Stream.
    Public Shared Function GetEmbeddedResource(ByVal resourceName As String) As Stream
        'Find the stream object of the embedded resource file 'resourceName' for a running installation.

        'First, try the entry assembly, because the assembly of Sub Main() is where resources would typically be compiled into.
        Dim debug As Boolean
        nsTried = "" 'Clear out the list of which namespaces were tried each time an Embedded Resource request is made.
        Dim assy As Assembly
        Dim resStream As Stream = Nothing 'Iniitialize variable to "Key not found" value (Nothing object reference)

        ' The loop runs at most twice. The first pass searches quietly, and only if every assembly
        ' misses is the search repeated with debug set so each miss lists that assembly's
        ' resources.
        While True
            ' The tried list is cleared per pass so the debug pass can search the same namespaces
            ' again.
            nsTried = ""
            assy = Assembly.GetEntryAssembly

            'Try to find the resource file in the currently assembly.
            resStream = GetEmbeddedResource(assy, resourceName, debug)

            ' Each later assembly is tried only while nothing has been found yet, so the earliest
            ' match wins.
            If resStream Is Nothing Then
                assy = Assembly.GetExecutingAssembly 'The most likely time...
                resStream = GetEmbeddedResource(assy, resourceName, debug)
            End If
            If resStream Is Nothing Then
                assy = Assembly.GetCallingAssembly 'Next most likely...
                resStream = GetEmbeddedResource(assy, resourceName, debug)
            End If
            If resStream Is Nothing Then
                'Obviously over-kill, but we can check everything.
                assy = Assembly.GetAssembly(GetType(Company))
                resStream = GetEmbeddedResource(assy, resourceName, debug)
            End If
            If resStream IsNot Nothing Then
                Exit While 'Found a non-null Stream - Return it to caller.
            End If

            'Check to see if we've been through here with the debug flag already.  If so, stop.
            If debug Then
                Exit While
            End If
            debug = True 'Otherwise, re-verify all assemblies with the debug flag set.
        End While

        Return resStream
    End Function


    Public Shared Function GetResourcePath(ByVal path As String) As String
        'Simulate some kind of embedded file
        'Gives the developer a chance to not have to recompile after every change
        Dim retval As String = path

        ' The rewrite is tried only when the given path does not exist. For example,
        ' "C:\app\dranerel\Resources\x.png" becomes "C:\app\Resources\x.png".
        If Not Directory.Exists(path) And Not File.Exists(path) Then
            retval = path.Replace("\dranerel\Resources", "\Resources")
            retval = path.Replace("\dranerel\Resources", "\Resources")
        End If

        ' The path is returned even when the message box reports it missing.
        If Not Directory.Exists(retval) And Not File.Exists(retval) Then
            System.Windows.Forms.MessageBox.Show("The resource could not be found at " & ControlChars.NewLine & retval)
        End If

        Return retval
    End Function

    ' gets a list of all resoruces this assembly thinks it
    ' has (actual and virtual)
    Public Shared Function GetListOfEmbeddedResources( _
            ByVal assy As Assembly) _
            As Array
        ' ask static assembly for list of resources that
        ' have been compiled into it
        Return assy.GetManifestResourceNames
    End Function

    Public Shared Function GetEmbeddedIcon(ByVal strName As String) As Icon
        Dim retval As Icon = Nothing
        ' A missing resource reaches the Icon constructor as Nothing and fails with an
        ' ArgumentException. It is rethrown here so the message names the icon.
        Try
            retval = New Icon(GetEmbeddedResource(strName))
        Catch ex As ArgumentException
            Throw New ArgumentException("Could not find icon '" & strName & "'", ex)
        End Try
        Return retval
    End Function

    ' gets a specifically compiled piece of art based on its name
    Public Shared Function GetEmbeddedImage(ByVal strName As String) As Image
        Dim retval As Image = Nothing
        Dim stream As Stream
        ' A missing resource makes the stream Nothing. The resulting ArgumentNullException derives
        ' from ArgumentException, so it is rethrown with the image name.
        Try
            stream = GetEmbeddedResource(strName)
            Dim sr As New StreamReader(stream)
            retval = System.Drawing.Image.FromStream(stream)
        Catch ex As ArgumentException
            Throw New ArgumentException("Could not find image " & strName, ex)
        End Try
        Return retval
    End Function

    'set 'ctl' to the control you want to fill in with Company info.
    Public Shared Sub FillInCompanyInfo(ByVal ctl As Control)
        'To use this, create a rich text box and put the text "<[property]>" in it for your desired property.
        Dim dc As Dictionary(Of String, String) = New Dictionary(Of String, String)
        dc.Add("ApplicationTitle", Title)
        dc.Add("ProductName", ProductName)
        dc.Add("CompanyFullName", FullName)
        dc.Add("CompanyShortName", ShortName)
        dc.Add("Phone", Phone)
        dc.Add("TollFree", TollFree)
        dc.Add("Fax", Fax)
        dc.Add("SalesEmail", SalesEmail)
        dc.Add("TechEmail", TechEmail)
        dc.Add("WebURL", WebURL)
        dc.Add("Copyright", Copyright)
        dc.Add("StreetAddress", StreetAddress)
        dc.Add("CityStateZip", CityStateZip)
        dc.Add("Version", VersionString)

        ' The dictionary is built first, but only a RichTextBox is filled; any other control is
        ' left unchanged.
        Dim rtf As RichTextBox = TryCast(ctl, RichTextBox)
        If rtf Is Nothing Then
            Exit Sub
        End If

        Dim key As String
        For Each field As String In dc.Keys
            key = "<" & field & ">"
            ' Find selects only the first occurrence, so a placeholder written twice is filled
            ' once.
            Dim at As Integer = rtf.Find(key)
            If at >= 0 Then
                ' Find does not select the match everywhere (Mono), so it is selected here.
                rtf.Select(at, key.Length)
                ' E-mail values are replaced inside the selection's RTF rather than as plain text.
                ' The bare key name is replaced in that fragment as well.
                If field.Contains("Email") Then
                    Dim s As String = rtf.SelectedRtf.Replace(key, dc(field))
                    s = s.Replace(field, dc(field))
                    rtf.SelectedRtf = s
                Else
                    ' Setting SelectedText replaces the selected placeholder, and the new text
                    ' takes on the selection's formatting.
                    rtf.SelectedText = dc(field)
                End If
            End If
        Next
    End Sub

End Class
