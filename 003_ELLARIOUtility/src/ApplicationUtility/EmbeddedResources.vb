Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Drawing

Namespace ApplicationUtility

    ''' <summary>
    ''' Finds embedded resources in the entry assembly and writes them out to a temporary folder on
    ''' disk.
    ''' </summary>
    Public Class EmbeddedResources

        Private Shared _path As String

        ''' <summary>
        ''' The directory where resources are temporarily extracted.
        ''' By default this is a folder named after the assembly in the
        ''' temporary directory; it is created when it does not exist.
        ''' 
        ''' This property is used when the GetTempResourcePath function (and thus ExtractResource)
        ''' is called.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property Path() As String
            Get
                ' In Visual Basic, Nothing compares equal to String.Empty, so the unset field also
                ' takes this branch.
                If _path = String.Empty Then
                    ' For example %TEMP%\MyApp. The folder is created on first read.
                    _path = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, My.Application.Info.AssemblyName)
                    If Not Directory.Exists(_path) Then
                        Console.WriteLine("Creating new path: " & _path)
                        Directory.CreateDirectory(_path)
                    End If
                End If
                Return _path
            End Get
            Set(ByVal value As String)
                _path = value
                ' The folder is created as soon as the value is set. A Nothing or empty value
                ' makes CreateDirectory throw.
                If Not Directory.Exists(_path) Then Directory.CreateDirectory(_path)
            End Set
        End Property

        ''' <summary>
        ''' Returns an embedded resource from the main assembly.
        ''' </summary>
        ''' <param name="resourceName">The name of the resource (that ends in the file extension) to retrieve.</param>
        ''' <returns>A stream object that contains the resource.</returns>
        ''' <remarks>The name is taken relative to the namespace of the
        ''' entry point, for example "Images.Picture.gif".
        ''' </remarks>
        Public Shared Function GetEmbeddedResource(ByVal resourceName As String) As Stream
            ' *** Retrieve the entry assembly

            Dim assy As Assembly = Assembly.GetEntryAssembly()

            ' *** Need to retrieve the root namespace...we assume it's the same
            ' *** as the namespace of the entry point
            Dim entryPointNS As String = assy.EntryPoint.ReflectedType.FullName
            ' The greedy match keeps everything before the last dot, so "MyApp.Program" gives
            ' "MyApp". A name with no dot does not match and is returned unchanged.
            Dim rootNS As String = Regex.Replace(entryPointNS, "(.*)[.].*", "$1")

            ' For example "Images.Picture.gif" becomes "MyApp.Images.Picture.gif".
            resourceName = rootNS & "." & resourceName
            Dim stream As Stream = Nothing
            Try
                ' Returns Nothing, rather than throwing, when no resource has exactly this name.
                stream = assy.GetManifestResourceStream(resourceName)
            Catch ex As Exception
                'Ignores exception...will do case-insensitive search next
            End Try
            If stream Is Nothing Then
                ' *** no resource found with the literal name - try case insensitive

                ' *** Try case-insensitive lookup
                For Each aResourceName As String In GetListOfEmbeddedResources()
                    ' Only names under the root namespace are compared.
                    If Not aResourceName.StartsWith(rootNS) Then Continue For

                    ' Upper-casing both sides makes the match case-insensitive. The first match
                    ' wins.
                    If aResourceName.ToUpper() = resourceName.ToUpper Then
                        stream = assy.GetManifestResourceStream(aResourceName)
                        Exit For
                    End If
                Next
            End If

            ' Nothing when neither lookup finds the resource, so callers must check for it.
            Return stream
        End Function

        ''' <summary>
        ''' Returns the path in the temporary resource folder where
        ''' a resource is extracted to.
        ''' </summary>
        ''' <param name="relativePath"></param>
        ''' <param name="filename"></param>
        ''' <returns></returns>
        ''' <remarks>.NET Requires that you 'extract' the ActiveX controls
        ''' to disk in order to use them. This method returns a disk path
        ''' to a temp resource folder for a filename.</remarks>
        Public Shared Function GetTempResourcePath(ByVal relativePath As String, ByVal filename As String) As String
            ' Path.Combine returns filename alone when relativePath is empty. A rooted filename
            ' replaces the base path entirely.
            Dim fname As String = IO.Path.Combine(relativePath, filename)
            ' Reading Path creates the default temporary folder if it does not exist.
            fname = IO.Path.Combine(EmbeddedResources.Path, fname)

            Return fname
        End Function

        ''' <summary>
        ''' Returns the path in the temporary resource folder where
        ''' a resource is extracted to.
        ''' </summary>
        ''' <param name="filename"></param>
        ''' <returns></returns>
        ''' <remarks>.NET Requires that you 'extract' the ActiveX controls
        ''' to disk in order to use them. This method returns a disk path
        ''' to a temp resource folder for a filename.</remarks>
        Public Shared Function GetTempResourcePath(ByVal filename As String) As String
            Return EmbeddedResources.GetTempResourcePath(String.Empty, filename)
        End Function

        Public Shared Function ExtractResource(ByVal resourceName As String, ByVal filename As String) As String
            Return EmbeddedResources.ExtractResource(String.Empty, resourceName, filename)
        End Function

        Public Shared Function ExtractResource(ByVal relativePath As String, ByVal resourceName As String, ByVal filename As String) As String
            Dim writer As BinaryWriter
            Dim buffer() As Byte
            Dim fromStream As Stream
            Dim fi As FileInfo
            Dim fs As FileStream

            fromStream = GetEmbeddedResource(resourceName)
            ' An empty string, not a path, signals a missing resource.
            If fromStream Is Nothing Then
                Console.WriteLine("The embedded resource could not be found")
                Return ""
            End If

            Dim path As String = GetTempResourcePath(relativePath, filename)

            ' *** Now check for file existence
            fi = New FileInfo(path)

            ' Creates any subfolder named in relativePath.
            If Not fi.Directory.Exists Then Directory.CreateDirectory(fi.Directory.FullName)

            ' An existing file is returned as it is and never overwritten, even if the embedded
            ' resource has changed.
            If File.Exists(path) Then
                fromStream.Close()
                Return path
            End If

            ' CreateNew throws if the file appears between the check above and this line.
            fs = New FileStream(path, FileMode.CreateNew)

            writer = New BinaryWriter(fs)

            ' Convert.ToInt32 throws OverflowException for a resource longer than Int32.MaxValue
            ' bytes.
            Dim length As Integer = Convert.ToInt32(fromStream.Length)

            ' Visual Basic array bounds are inclusive, so (length - 1) gives exactly length bytes.
            ' A zero-length resource gives an empty array.
            buffer = New [Byte](length - 1) {}
            If buffer.Length <> fromStream.Length Then
                Console.WriteLine(String.Format("The array length does not match: {0}, {1}", buffer.Length, fromStream.Length))
                Return path
            End If

            Try
                fromStream.Read(buffer, 0, length)
                writer.Write(buffer)
            Catch ex As Exception
                ' Failures are written to the console, the partial file is removed and an empty
                ' string is returned.
                Console.WriteLine("Could not extract resource: " & ex.Message)
                writer.Close()
                File.Delete(path)
                path = ""
            Finally
                fromStream.Close()
                writer.Close()
            End Try

            Return path
        End Function

        ''' <summary>
        ''' Returns an list of embedded resources as an array of strings
        ''' from the entry assembly. 
        ''' </summary>
        ''' <returns>string array of resource names or an empty array</returns>
        Public Shared Function GetListOfEmbeddedResources() As Array
            ' The elements are Strings even though the return type is Array.
            Return Assembly.GetEntryAssembly().GetManifestResourceNames()
        End Function

        ''' <summary>
        ''' Returns an list of embedded resources as an array of strings from a specific assembly
        ''' </summary>
        ''' <param name="assy">Assembly to query for resource names</param>
        ''' <returns>string array of resource names or an empty array</returns>
        Public Shared Function GetListOfEmbeddedResources(ByVal assy As Assembly) As Array
            Return assy.GetManifestResourceNames()
        End Function

        ''' <summary>
        ''' Returns an embedded resource as a StreamReader based on its string
        ''' name. This is useful for loading embedded 
        ''' template resources, html content, or any other text 
        ''' based resources. Do not use this method for binary 
        ''' data.
        ''' </summary>
        ''' <remarks>This function automatically retrieves the correct
        ''' assembly and looks the name up case-insensitively.
        ''' </remarks>
        ''' <param name="strName">
        ''' The name of the resource relative to the root namespace.
        ''' The name must end with the file extension.
        ''' 
        ''' Ex. myImages.MainMenu.bmp
        ''' </param>
        ''' <returns>
        ''' A StreamReader over the resource.
        ''' </returns>
        Public Shared Function GetEmbeddedStreamReader(ByVal strName As String) As StreamReader
            Dim stream As Stream = EmbeddedResources.GetEmbeddedResource(strName)
            ' When the resource is missing, the stream is Nothing and the StreamReader constructor
            ' throws ArgumentNullException.
            Return New StreamReader(stream)
        End Function

        ''' <summary>
        ''' Returns a StringReader over the given text.
        ''' </summary>
        ''' <param name="resource">The text to read.</param>
        ''' <returns></returns>
        Public Shared Function GetEmbeddedStringReader(ByVal resource As String) As StringReader
            ' Wraps the given text itself. No resource is looked up.
            Return New StringReader(resource)
        End Function

        ''' <summary>
        ''' Returns an embedded icon resource as an Icon object based on the
        ''' name of an icon file that is embedded as a resource into the project. 
        ''' </summary>
        ''' <remarks>This function automatically retrieves the correct
        ''' assembly and looks the name up case-insensitively.
        ''' </remarks>
        ''' <param name="iconName">
        ''' The name of the resource relative to the root namespace.
        ''' The name must end with the file extension.
        ''' 
        ''' Ex. myImages.MainMenu.ico
        ''' </param>
        ''' <returns>An Icon object</returns>
        Public Shared Function GetEmbeddedIcon(ByVal iconName As String) As Drawing.Icon
            Dim icon As Drawing.Icon = Nothing
            Try
                icon = New Drawing.Icon(EmbeddedResources.GetEmbeddedResource(iconName))
            Catch ex As ArgumentException
                ' The caught exception is passed on as the inner exception.
                Throw New ArgumentException("Could not find icon '" & iconName & "'", ex)
            End Try
            Return icon
        End Function

        ''' <summary>
        ''' Returns an embedded image resource as an image object. 
        ''' The method loads an image and returns an Drawing.Image object 
        ''' which can be assigned to a PictureBox image property or 
        ''' used with Graphics operations.
        ''' </summary>
        ''' <remarks>This function automatically retrieves the correct
        ''' assembly and looks the name up case-insensitively.
        ''' </remarks>
        ''' <param name="imageName">
        ''' The name of the resource relative to the root namespace.
        ''' The name must end with the file extension.
        ''' 
        ''' Ex. myImages.MainMenu.png
        ''' </param>
        ''' <returns>An Image Object</returns>
        Public Shared Function GetEmbeddedImage(ByVal imageName As String) As Drawing.Image
            Dim image As Drawing.Image = Nothing
            Try
                Dim stream As Stream = EmbeddedResources.GetEmbeddedResource(imageName)
                Dim reader As New StreamReader(stream)
                ' GDI+ needs the stream to stay open for the life of the image, so it is not
                ' closed here.
                image = Drawing.Image.FromStream(stream)

            Catch ex As ArgumentException
                ' As in GetEmbeddedIcon, the caught exception is kept as the inner exception.
                Throw New ArgumentException("Could not find image " & imageName, ex)
            End Try
            Return image
        End Function

    End Class

End Namespace
