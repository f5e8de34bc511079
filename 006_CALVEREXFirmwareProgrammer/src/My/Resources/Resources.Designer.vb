Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Public Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CALVEREX.FirmwareProgrammer.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to body {
        '''	margin-top: 8px;
        '''	margin-bottom: 4px;
        '''}
        '''
        '''div#session {
        '''	width:100%;
        '''}
        '''
        '''div#session table {
        '''	margin-bottom: 8px;
        '''}
        '''
        '''table {
        '''	font-family: Verdana, Arial, Helvetica;
        '''	border-collapse: collapse;
        '''	border: #000066 1px solid;
        '''}
        '''
        '''a {
        '''	color: RoyalBlue;
        '''	font-weight: bold;
        '''}
        '''
        '''a:hover {
        '''	color: Orange;
        '''}
        '''
        '''table.LabTable {
        '''	width:100%;
        '''}
        '''
        '''table.LabTable>thead>tr>th, table.LabTable>tbody>tr>td {
        '''	padding:3px;
        '''}
        '''
        '''.True {
        '''	color: red;
        '''	font-weight: bold;
        '''}
        '''
        '''.False {
        '''	color: gray;
        '''}
        '''
        '''table.LabTable th {
        '''	padding-left: 5px;
        '''	padding-right: 5px;
        '''	text-align: left;
        '''  [rest of string was truncated]&quot;;.
        '''</summary>
        Public ReadOnly Property log_css() As String
            Get
                Return ResourceManager.GetString("log_css", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;
        '''&lt;stylesheet version=&quot;1.0&quot; xmlns:xsl=&quot;http://www.w3.org/1999/XSL/Transform&quot;&gt;
        '''	&lt;output method=&quot;xml&quot; indent=&quot;yes&quot;/&gt;
        '''	&lt;template match=&quot;//field-rename&quot; /&gt;
        '''	&lt;template match=&quot;//field-rename-r2&quot; /&gt;
        '''&lt;/stylesheet&gt;.
        '''</summary>
        Public ReadOnly Property log_field_info_xml() As String
            Get
                Return ResourceManager.GetString("log_field_info_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;
        '''&lt;stylesheet version=&quot;1.0&quot; xmlns:xsl=&quot;http://www.w3.org/1999/XSL/Transform&quot;&gt;
        '''	&lt;output method=&quot;xml&quot; indent=&quot;yes&quot;/&gt;
        '''	&lt;template match=&quot;/result-set&quot;&gt;
        '''		&lt;copy&gt;
        '''			&lt;apply-templates select=&quot;@*&quot;/&gt;
        '''			&lt;apply-templates mode=&quot;copy&quot; select=&quot;//rows[not(@rowCount &gt; 0)]&quot; /&gt;
        '''		&lt;/copy&gt;
        '''	&lt;/template&gt;
        '''	&lt;template match=&quot;rows[@rowCount &gt; 0]&quot;&gt;
        '''		&lt;copy&gt;
        '''			&lt;apply-templates select=&quot;@*&quot;/&gt; [rest of string was truncated]&quot;;.
        '''</summary>
        Public ReadOnly Property log_xml() As String
            Get
                Return ResourceManager.GetString("log_xml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property tbrDelete_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbrDelete_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property tbrEmail_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbrEmail_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property tbrExport_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbrExport_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property tbrOpen_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbrOpen_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property tbrOptions() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbrOptions", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property tbrOptions_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbrOptions_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property tbrRefresh_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbrRefresh_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
