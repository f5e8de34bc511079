' Derives the running application's identity (company, product name and version) from an assembly
' and uses it to build folder paths and registry keys for that product. Every path and key
' property goes through GetAssembly, CompanyName, ProductName and ProductVersion, so the same
' Company\Product\Version suffix appears under the common, roaming and local data folders and
' under HKLM and HKCU. ProductName's override is shared static state, so set it before the first
' path or key is read, or earlier results will use the assembly name.
Imports System.Reflection
Imports ELLARIO.Utility.Paths
Imports Microsoft.Win32

Namespace ApplicationUtility

    Public Class ApplicationInfo

        ' Allow setting a custom ProductName (App Name)
        Private Shared _productName As String

        ''' <summary>
        ''' Path where application executable is running from.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property StartupPath() As String
            Get
                ' Taken from the application domain rather than from GetAssembly, so it does not
                ' change when GetAssembly falls back to a library assembly.
                Return AppDomain.CurrentDomain.BaseDirectory
            End Get
        End Property

        Public Shared ReadOnly Property CommonAppDataPath() As String
            Get
                Return GetVersionedPath(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData))
            End Get
        End Property

        Public Shared ReadOnly Property CommonAppDataRegistry() As RegistryKey
            Get
                ' Each read builds a new key object, which the caller must close or dispose.
                Dim subKey As String = String.Format("{0}\{1}\{2}", CompanyName, ProductName, ProductVersion)
                ' CreateSubKey opens the key if it exists and creates it otherwise, returning it
                ' writable; under LocalMachine this needs write access to that hive, and any
                ' failure reaches the caller.
                Return Registry.LocalMachine.CreateSubKey("SOFTWARE\" & subKey)
            End Get
        End Property

        Public Shared ReadOnly Property UserAppDataPath() As String
            Get
                Return GetVersionedPath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
            End Get
        End Property

        Public Shared ReadOnly Property UserAppDataRegistry() As RegistryKey
            Get
                Dim subKey As String = String.Format("{0}\{1}\{2}", CompanyName, ProductName, ProductVersion)
                Return Registry.CurrentUser.CreateSubKey("SOFTWARE\" & subKey)
            End Get
        End Property

        Public Shared ReadOnly Property LocalUserAppDataPath() As String
            Get
                Return GetVersionedPath(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
            End Get
        End Property

        Public Shared ReadOnly Property ExecutablePath() As String
            Get
                Return GetAssembly().Location
            End Get
        End Property

        Public Shared ReadOnly Property ProductVersion() As String
            Get
                Return GetAssembly.GetName.Version.ToString
            End Get
        End Property

        Public Shared ReadOnly Property CompanyName() As String
            Get
                Dim asm As Assembly = GetAssembly()
                Dim attributes() As Object = asm.GetCustomAttributes(GetType(AssemblyCompanyAttribute), True)
                ' The assembly must carry an AssemblyCompanyAttribute; with none, the array is
                ' empty and reading element 0 throws.
                Dim companyAttribute As AssemblyCompanyAttribute = CType(attributes(0), AssemblyCompanyAttribute)
                Return companyAttribute.Company
            End Get
        End Property

        Public Shared Property ProductName() As String
            Get
                ' Only Nothing falls back to the assembly name: setting Nothing restores the
                ' default, while an empty string is returned as it is.
                If _productName IsNot Nothing Then Return _productName
                Return GetAssembly.GetName.Name
            End Get
            Set(ByVal theProduct As String)
                _productName = theProduct
            End Set
        End Property

        Public Shared Function GetAssembly() As Assembly
            ' The entry assembly is Nothing when the process was not started from a managed
            ' executable; the fallbacks then use the assembly that called GetAssembly and then
            ' this code's own assembly.
            Dim asm As Assembly = Assembly.GetEntryAssembly
            If asm Is Nothing Then asm = Assembly.GetCallingAssembly()
            If asm Is Nothing Then asm = Assembly.GetExecutingAssembly()
            Return asm
        End Function

        ''' <summary>
        ''' Determines the <c>base/Company_Name/Product_Name/Product_Version</c>
        ''' folder for this environment
        ''' </summary>
        ''' <param name="base">The folder to base the rest of the path off of</param>
        ''' <returns></returns>
        ''' <remarks>Creates the directories that it returns on disk</remarks>
        Public Shared Function GetVersionedPath(ByVal base As String) As String
            Return PathUtility.Combine(True, base, CompanyName, ProductName, ProductVersion)
        End Function

        ''' <summary>
        ''' Determines the <c>base/Company_Name/Product_Name</c>
        ''' folder for this environment.
        ''' </summary>
        ''' <param name="base">The folder to base the rest of the path off of</param>
        ''' <returns></returns>
        ''' <remarks>Creates the directories that it returns on disk</remarks>
        Public Shared Overloads Function GetProductPath(ByVal base As String) As String
            Return PathUtility.Combine(True, base, CompanyName, ProductName)
        End Function

        Public Shared Overloads Function GetProductPath(ByVal base As Environment.SpecialFolder) As String
            ' Resolves the special folder to its path first, then appends company and product
            ' without the version.
            Return GetProductPath(Environment.GetFolderPath(base))
        End Function

        Public Shared Overloads Function GetProductPath(ByVal base As IO.Directory) As String
            Return GetProductPath(base.ToString)
        End Function

    End Class
End Namespace
