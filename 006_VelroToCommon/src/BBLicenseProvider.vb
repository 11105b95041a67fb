Imports System.ComponentModel

''' <summary>
''' Licence provider of the VelroTo components, on .NET's component-licensing model: a running
''' program is granted the licence; at design time the framework's LicFileLicenseProvider decides.
''' </summary>
Public Class BBLicenseProvider
    Inherits LicenseProvider

    Private ReadOnly designTimeProvider As New LicFileLicenseProvider()

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        If context.UsageMode = LicenseUsageMode.Runtime Then
            Return New RuntimeLicense(type.FullName)
        End If
        Return designTimeProvider.GetLicense(context, type, instance, allowExceptions)
    End Function

    Private Class RuntimeLicense
        Inherits License

        Private ReadOnly _key As String

        Public Sub New(ByVal key As String)
            _key = key
        End Sub

        Public Overrides ReadOnly Property LicenseKey() As String
            Get
                Return _key
            End Get
        End Property

        Public Overrides Sub Dispose()
        End Sub
    End Class
End Class
