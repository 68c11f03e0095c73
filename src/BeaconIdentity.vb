Imports System.Security.Principal

''' <summary>
''' The identity wraps a Guid and always reports itself as authenticated with type "Beacon",
''' whatever Guid it holds, Guid.Empty included.
''' </summary>
Public Class BeaconIdentity
    Implements IIdentity

    Private ReadOnly _identity As Guid

    Public Sub New(ByVal identity As Guid)
        _identity = identity
    End Sub

    Public ReadOnly Property AuthenticationType As String Implements IIdentity.AuthenticationType
        Get
            Return "Beacon"
        End Get
    End Property

    Public ReadOnly Property IsAuthenticated As Boolean Implements IIdentity.IsAuthenticated
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IIdentity.Name
        Get
            ' The name is the Guid in its default hyphenated text form, which the tests compare
            ' with Guid.ToString.
            Return _identity.ToString
        End Get
    End Property

End Class
