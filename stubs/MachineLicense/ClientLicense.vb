' Stand-in for Ralnorix.MachineLicense, the maker's licence component, which cannot be had.
' It stands in for a licence server and always refuses: Licensed and DemoVersion stay False
' whatever is set, and no key, setting or date changes that.
Imports System.ComponentModel

''' <summary>
''' The outcome of a licence check. This stand-in only ever answers Refused.
''' </summary>
Public Enum ValidationStatus
    Refused
End Enum

''' <summary>
''' A licence component that no licence server ever grants.
''' </summary>
Public Class ClientLicense
    Inherits Component

    Public ApplicationName As String
    Public CustomData As String
    Public LicenseServers As String
    Public PublicKey As String
    Public ResourceName As String

    Public Sub New(ByVal container As IContainer)
        container.Add(Me)
    End Sub

    Public Sub New(ByVal resourceName As String)
        Me.ResourceName = resourceName
    End Sub

    Public Function VerifyLicense(ByVal contactServer As Boolean) As ValidationStatus
        Return ValidationStatus.Refused
    End Function

    Public ReadOnly Property Licensed() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DemoVersion() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DemoDaysRemaining() As Integer
        Get
            Return 0
        End Get
    End Property

    Public Function GetResultDescription(ByVal status As ValidationStatus) As String
        Return "No license server granted a license for " & ResourceName & "."
    End Function

End Class
