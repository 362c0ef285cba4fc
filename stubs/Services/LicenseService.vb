' Stand-in for the maker's shared library Phantom_Planner (Phantom_Planner.Services), which cannot be had here.
' The licence server behind it cannot be reached either, so this stand-in always refuses: the
' program is never licensed, no key is accepted and none is made.

Namespace Services

    ''' <summary>
    ''' Licence state of a product.
    ''' </summary>
    Public Class LicenseService
        Implements IDisposable

        Public Sub New(productId As Integer, productKey As String, productName As String, lockedFeatures As String)
            Me.ProductName = productName
            Me.LockedFeatures = lockedFeatures
        End Sub

        Public ReadOnly Property ProductName As String

        ''' <summary>The features that stay locked without a licence.</summary>
        Public ReadOnly Property LockedFeatures As String

        ''' <summary>Always False: no licence can be confirmed.</summary>
        Public ReadOnly Property IsLicensed As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Raised when the licence state changes; with no server it never does.</summary>
        Public Event StatusChanged As EventHandler

        ''' <summary>The check at start-up; without a server there is nothing to confirm.</summary>
        Public Function StartupCheckAsync() As Task
            Return Task.CompletedTask
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
