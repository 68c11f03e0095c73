Imports System.Security.Principal

''' <summary>
''' The principal only hands out its BeaconIdentity; it holds no roles.
''' </summary>
Public Class BeaconPrincipal
    Implements IPrincipal

    Private ReadOnly _identity As BeaconIdentity

    Public Sub New(ByVal identity As BeaconIdentity)
        _identity = identity
    End Sub

    Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
        Get
            Return _identity
        End Get
    End Property

    ''' <summary>
    ''' False for every role, so role checks never pass and only the identity's Name tells callers
    ''' apart.
    ''' </summary>
    Public Function IsInRole(ByVal role As String) As Boolean Implements IPrincipal.IsInRole
        Return False
    End Function

End Class
