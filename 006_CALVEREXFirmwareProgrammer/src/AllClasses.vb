' Gathers helper types for the programmer application: a file path paired with a status, a mail
' sender, lookup of embedded and on-disk resources, and registration of the ".hex" extension.
' EmailHandler collects recipients, subject, body and attachment paths, then hands them to a MAPI
' session on a separate STA thread, either waiting for that thread or not. EmbeddedResources
' resolves a short resource name against the assembly manifest and builds readers, icons and
' images on the returned stream, tracing the available names when a lookup fails. FileAssociations
' checks the registration, asks the user until they opt out, and writes or deletes it through an
' external association manager.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Pairs a file path with its programming status; both fields are public and stay unset until
''' assigned.
''' </summary>
Public Class FileItem
    Public Status As FirmwareProgrammer.FileStatus
    Public Path As String
End Class

#Region "Email Handler"
''' <summary>
''' Holds message data until Send or SendDialog passes it to a mail session on its own thread;
''' DoSend reads these fields on that thread, so they are read when the thread runs, not when Send
''' is called.
''' </summary>
Public Class EmailHandler
    ''' <summary>
    ''' Recipient lists start empty rather than Nothing, so AddToRecipient and AddCcRecipient work
    ''' on a freshly created handler.
    ''' </summary>
    Private _toRecipients As New EmailRecipientCollection
    Private _ccRecipients As New EmailRecipientCollection
    Private _subject As String
    Private _body As String
    ''' <summary>
    ''' Holds paths only; DoSend attaches those that exist when it runs and skips the rest without
    ''' notice.
    ''' </summary>
    Private _attachments As New Specialized.StringCollection

    Public Property ToRecipients() As EmailRecipientCollection
        Get
            Return _toRecipients
        End Get
        Set(ByVal value As EmailRecipientCollection)
            _toRecipients = value
        End Set
    End Property

    Public Property CcRecipients() As EmailRecipientCollection
        Get
            Return _ccRecipients
        End Get
        Set(ByVal value As EmailRecipientCollection)
            _ccRecipients = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(ByVal Value As String)
            _subject = Value
        End Set
    End Property

    Public Property Body() As String
        Get
            Return _body
        End Get
        Set(ByVal Value As String)
            _body = Value
        End Set
    End Property

    Public Property Attachments() As Specialized.StringCollection
        Get
            Return _attachments
        End Get
        Set(ByVal Value As Specialized.StringCollection)
            _attachments = Value
        End Set
    End Property

    Public Sub AddToRecipient(ByVal name As String, ByVal address As String)
        _toRecipients.Add(name, address)
    End Sub

    Public Sub AddCcRecipient(ByVal name As String, ByVal address As String)
        _ccRecipients.Add(name, address)
    End Sub

    Private Class EmailRecipient
        Private _name As String
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Value
            End Set
        End Property

        Private _address As String
        Public Property Address() As String
            Get
                Return _address
            End Get
            Set(ByVal Value As String)
                _address = Value
            End Set
        End Property

        Public Sub New(ByVal name As String, ByVal address As String)
            _name = name
            _address = address
        End Sub
    End Class

    ''' <summary>
    ''' Exposes only Add and a non-generic enumerator, so items come back as Object and DoSend casts
    ''' each one to EmailRecipient in its For Each loops.
    ''' </summary>
    Public Class EmailRecipientCollection
        Implements System.Collections.IEnumerable
        Private _recipients As New List(Of EmailRecipient)

        Public Sub Add(ByVal name As String, ByVal address As String)
            _recipients.Add(New EmailRecipient(name, address))
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _recipients.GetEnumerator()
        End Function
    End Class


    ''' <summary>
    ''' Blocks the caller until the send thread ends, checking once a second, so it can return up to
    ''' a second after the mail session finishes.
    ''' </summary>
    Public Sub SendDialog()
        Send(True)
    End Sub

    ''' <summary>
    ''' Returns as soon as the send thread starts; nothing reports back whether the send succeeded.
    ''' </summary>
    Public Sub Send()
        Send(False)
    End Sub

    Private Sub Send(ByVal wait As Boolean)
        Dim starter As New Threading.ThreadStart(AddressOf DoSend)
        Dim sender As New Threading.Thread(starter)
        ' Apartment state can only be set before Start, so the STA setting comes first; the mail
        ' session then runs on this thread rather than the caller's.
        sender.SetApartmentState(Threading.ApartmentState.STA)
        sender.Start()
        If wait Then
            While sender.IsAlive
                Threading.Thread.Sleep(1000)
            End While
        End If
    End Sub

    Private Sub DoSend()
        Dim m As New Win32Mapi.Mapi
        ' Set only after Logon returns, so Finally calls Logoff only for a session that was
        ' opened; a Logon failure skips Logoff.
        Dim loggedOn As Boolean = False
        Try
            m.Logon(IntPtr.Zero)
            loggedOn = True
            m.Reset()

            ' To entries are added with the flag False and Cc entries with True, in that order,
            ' after Reset.
            For Each rec As EmailRecipient In ToRecipients
                m.AddRecipient(rec.Name, rec.Address, False)
            Next

            For Each rec As EmailRecipient In CcRecipients
                m.AddRecipient(rec.Name, rec.Address, True)
            Next

            For Each fName As String In _attachments
                ' Check if file exists then attach
                If File.Exists(fName) Then
                    m.Attach(fName)
                End If
            Next

            m.Send(_subject, _body, True)
        Finally
            If loggedOn Then
                m.Logoff()
            End If
        End Try
    End Sub
End Class
#End Region

Public Class EmbeddedResources
    ''' <summary>
    ''' Returns Nothing rather than throwing when the resource is absent or the lookup fails; the
    ''' builder methods below turn that into an exception.
    ''' </summary>
    Public Shared Function GetEmbeddedResource(ByVal resourceName As String) As Stream
        ' FullName reads like "Name, Version=..., Culture=..., PublicKeyToken=...", so the first
        ' comma-separated part is the simple name; for an assembly named Prog, "logo.ico" becomes
        ' "Prog.logo.ico".
        Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        ' This is the root namespace from the "Default namespace" property of the Visual Studio project.
        ' It the name of the embedded assembly resources are prefixed with.
        Dim rootNamespace As String = assembly.FullName.Split(","c)(0)
        ' Name of the resource prefixed with the root namespace.
        resourceName = rootNamespace & "." & resourceName

        Dim imageStream As Stream = Nothing
        Try
            imageStream = assembly.GetManifestResourceStream(resourceName)
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

        If imageStream Is Nothing Then
            ' If the resource was not found then write a list of what resources are available

            Trace.WriteLine("Could not find embedded resource: " & resourceName)
            Trace.WriteLine("Listing the embedded resources: ")

            ' Writes manifest names until the first one that lacks the prefix or matches the
            ' requested name ignoring case, since either explains the miss; otherwise every name
            ' is listed.
            For Each str As String In GetListOfEmbeddedResources()
                If Not str.StartsWith(rootNamespace) Then
                    Trace.WriteLine(vbTab & "(resource list truncated due to the following...")
                    Trace.WriteLine("The assembly name and root namespace do not appear to match.")
                    Trace.WriteLine("Embedded resource names are based on the root namespace, but the root namespace ")
                    Trace.WriteLine("is set by the Visual Studio setting, not the assembly name.")
                    Exit For
                End If
                If str.ToUpper() = resourceName.ToUpper() Then
                    Trace.WriteLine(vbTab & "(resource list truncated due to the following...")
                    Trace.WriteLine("The names appear to match except for casing. See below.")
                    Trace.WriteLine(vbTab & "Expected: " & resourceName)
                    Trace.WriteLine(vbTab & "Actual  : " & str)
                    Exit For
                End If
                Trace.WriteLine(vbTab & str)

            Next
        End If

        Return imageStream
    End Function

    ''' <summary>
    ''' Tries the path as given, then with the "\hsi" folder removed, e.g.
    ''' "C:\App\hsi\Resources\a.bin" becomes "C:\App\Resources\a.bin"; if neither exists it shows a
    ''' message but still returns the rewritten path.
    ''' </summary>
    Public Shared Function GetResourcePath(ByVal path As String) As String
        Dim _path As String = path
        If Not (IO.Directory.Exists(path) Or IO.File.Exists(path)) Then
            _path = path.Replace("\hsi\Resources", "\Resources")
            _path = path.Replace("\hsi\Resources", "\Resources")
        End If

        If Not (IO.Directory.Exists(_path) Or IO.File.Exists(_path)) Then _
            Windows.Forms.MessageBox.Show("The resource could not be found at " & vbCrLf & _path)

        Return _path
    End Function
    Public Shared Function GetListOfEmbeddedResources() As System.Array
        Return System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
    End Function

    ''' <summary>
    ''' A missing resource gives a Nothing stream, which makes the StreamReader constructor throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Shared Function GetEmbeddedStreamReader(ByVal strName As String) As StreamReader
        Dim i As IO.Stream = GetEmbeddedResource(strName)
        Return New StreamReader(i)
    End Function
    Public Shared Function GetEmbeddedStringReader(ByVal resource As String) As StringReader
        Return New StringReader(resource)
    End Function

    ''' <summary>
    ''' A missing resource or data that is not an icon surfaces as ArgumentException from the Icon
    ''' constructor and is rethrown with the resource name, keeping the original as the inner
    ''' exception.
    ''' </summary>
    Public Shared Function GetEmbeddedIcon(ByVal strName As String) As Icon
        Dim ico As Icon = Nothing

        Try
            ico = New Icon(GetEmbeddedResource(strName))
        Catch ex As ArgumentException
            Throw New ArgumentException("Could not find icon '" & strName & "'", ex)
        End Try

        Return ico
    End Function

  
    ''' <summary>
    ''' GDI+ needs the source stream open for the image's lifetime, so the stream is not disposed
    ''' here; a missing resource or non-image data raises ArgumentException, rethrown with the name.
    ''' </summary>
    Public Shared Function GetEmbeddedImage(ByVal strName As String) As Image
        Dim img As Image = Nothing
        Try
            Dim stream1 As Stream = GetEmbeddedResource(strName)
            Dim str As New StreamReader(stream1)

            img = Image.FromStream(stream1)

        Catch ex As ArgumentException
            Throw New ArgumentException("Could not find image" & strName, ex)
        End Try
        Return img
    End Function


End Class

''' <summary>
''' File Assocation adapted from the CodeProject.com file:
''' Manage Your File Extensions Set in the Registry
''' </summary>
Public Class FileAssociations
#Region "Properties"
    ''' <summary>
    ''' The extension and program ID are passed together to every check, set and delete call, so a
    ''' change here applies to all of them.
    ''' </summary>
    Private Const ext As String = ".hex"
    Private Const progId As String = "GalreToFirmwareFile"
    Private Const friendlyName As String = "Hex File"

    Private Shared exePath As String = Application.ExecutablePath
    ''' <summary>
    ''' Replaces the executable's file name with "resource.dll", so "C:\Prog\app.exe" gives
    ''' "C:\Prog\resource.dll", which is registered as the icon source.
    ''' </summary>
    Private Shared iconPath As String = exePath.Replace( _
        System.IO.Path.GetFileName(Application.ExecutablePath), _
        "resource.dll")

#End Region

    ''' <summary>
    ''' Skipped under a debugger; otherwise it asks only when the extension is unregistered and the
    ''' user has not opted out, and it saves the opt-out whichever button was pressed.
    ''' </summary>
    Protected Friend Shared Sub CheckFileAssociationAndPrompt()
        If System.Diagnostics.Debugger.IsAttached Then
            Exit Sub
        End If

        Dim isRegistered As Boolean = ELLARIO.Utility.ApplicationUtility.FileAssociationManager.CheckFileAssociation(ext, progId)

        If Not isRegistered And _
        Not My.Settings.DontAskAssociatedWithHexFiles Then

            ' {0} is a line break, {1} the product name and {2} the extension.
            Dim mText As String = String.Format( _
                "Do you want to set {1} as the default program {0}" & _
                "for opening {2} files?{0}{0}" & _
                "This would allow you to open a {2} in this program " & _
                "by double clicking on it.", _
                    vbNewLine, Application.ProductName, ext)

            Dim m = New CustomMessageBox.MsgBox(mText, "Confirm New File Association")
            m.SetButtons("Yes", "No")
            m.SetCheckbox("Don't ask me again", False)
            m.ShowDialog(frmMain)

            If m.CheckboxChecked Then
                My.Settings.DontAskAssociatedWithHexFiles = True
                My.Settings.Save()
            End If

            ' Button1 is the first label given to SetButtons, here "Yes".
            If m.DialogBoxResult = CustomMessageBox.DialogBoxResult.Button1 Then
                SetFileAssociation()
            End If
        End If
    End Sub

    Protected Friend Shared Function CheckFileAssociation() As Boolean
        Return ELLARIO.Utility.ApplicationUtility.FileAssociationManager.CheckFileAssociation(ext, progId)
    End Function

    ''' <summary>
    ''' Registry failures are reported in a message box instead of propagating, so callers cannot
    ''' tell whether the association was written.
    ''' </summary>
    Protected Friend Shared Sub SetFileAssociation()
        Try
            ELLARIO.Utility.ApplicationUtility.FileAssociationManager.SetFileAssociation(ext, progId, friendlyName, iconPath, "1")
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("The Windows registry setting could not be changed. You may need administrative permissions to change it.")
        End Try
    End Sub

    ''' <summary>
    ''' Like SetFileAssociation, any exception ends in a message box; callers can recheck the result
    ''' with CheckFileAssociation.
    ''' </summary>
    Protected Friend Shared Sub RemoveFileAssociation()
        Try
            ELLARIO.Utility.ApplicationUtility.FileAssociationManager.DeleteFileAssociation(ext, progId)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("The Windows registry setting could not be changed. You may need administrative permissions to change it.")
        End Try
    End Sub
End Class
