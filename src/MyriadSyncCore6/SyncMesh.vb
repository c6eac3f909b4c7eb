' Holds just a Guid for a sync mesh; setting it raises no change notification.
Namespace MyriadSyncCore6

    Public Class SyncMesh

        Private _Guid As Guid
        Public Property Guid() As Guid
            Get
                Return _Guid
            End Get
            Set(ByVal value As Guid)
                _Guid = value
            End Set
        End Property

    End Class

End Namespace
