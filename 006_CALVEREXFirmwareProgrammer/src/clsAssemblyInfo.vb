Imports System
Imports System.Reflection

Public Class clsAssemblyInfo
    Public Shared ReadOnly Property Company() As String
        Get
            Return CType(Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyCompanyAttribute)), AssemblyCompanyAttribute).Company
        End Get
    End Property
    Public Shared ReadOnly Property Version() As String
        Get
            ' ClickOnce (ApplicationDeployment) is not to be had under Mono: the assembly version serves.
            Return My.Application.Info.Version.ToString
        End Get
    End Property
    Public Shared ReadOnly Property Copyright() As String
        Get
            Return CType(Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyCopyrightAttribute)), AssemblyCopyrightAttribute).Copyright
        End Get
    End Property
    Public Shared ReadOnly Property Description() As String
        Get
            Return CType(Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyDescriptionAttribute)), AssemblyDescriptionAttribute).Description
        End Get
    End Property
    Public Shared ReadOnly Property Product() As String
        Get
            Return CType(Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyProductAttribute)), AssemblyProductAttribute).Product
        End Get
    End Property
    Public Shared ReadOnly Property Title() As String
        Get
            Return CType(Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyTitleAttribute)), AssemblyTitleAttribute).Title
        End Get
    End Property
    Public Shared ReadOnly Property Trademark() As String
        Get
            Return CType(Attribute.GetCustomAttribute(System.Reflection.Assembly.GetExecutingAssembly, GetType(System.Reflection.AssemblyTrademarkAttribute)), AssemblyTrademarkAttribute).Trademark
        End Get
    End Property
End Class
