Option Strict On

Namespace RenroNor.Net

    ''' <summary>
    ''' Converts integers between the host's byte order and the network's (big-endian) order.
    ''' </summary>
    Friend NotInheritable Class ByteOrderTransform

        ''' <summary>
        ''' Private so no instance can be made; every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' On a little-endian host the bytes are reversed, so &amp;H0102S comes back as
        ''' &amp;H0201S; on a big-endian host the value is returned unchanged.
        ''' </summary>
        Public Shared Function NetworkToHostOrder(ByVal value As Int16) As Int16
            Return System.Net.IPAddress.NetworkToHostOrder(value)
        End Function

        Public Shared Function NetworkToHostOrder(ByVal value As Int32) As Int32
            Return System.Net.IPAddress.NetworkToHostOrder(value)
        End Function

        Public Shared Function NetworkToHostOrder(ByVal value As Int64) As Int64
            Return System.Net.IPAddress.NetworkToHostOrder(value)
        End Function

        ''' <summary>
        ''' The same swap as NetworkToHostOrder, so converting a value one way and then the other
        ''' gives it back unchanged.
        ''' </summary>
        Public Shared Function HostToNetworkOrder(ByVal value As Int16) As Int16
            Return System.Net.IPAddress.HostToNetworkOrder(value)
        End Function

        Public Shared Function HostToNetworkOrder(ByVal value As Int32) As Int32
            Return System.Net.IPAddress.HostToNetworkOrder(value)
        End Function

        ''' <summary>
        ''' On a little-endian host all eight bytes are reversed.
        ''' </summary>
        Public Shared Function HostToNetworkOrder(ByVal value As Int64) As Int64
            Return System.Net.IPAddress.HostToNetworkOrder(value)
        End Function

    End Class

End Namespace
