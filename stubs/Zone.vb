' Stand-in for System.Security.Policy.Zone and System.Security.SecurityZone, which .NET 10 keeps
' none that works (its compatibility Zone answers Nothing).
Namespace System.Security

    Public Enum SecurityZone
        NoZone = -1
        MyComputer = 0
        Intranet = 1
        Internet = 3
    End Enum

End Namespace

Namespace System.Security.Policy

    Public NotInheritable Class Zone
        Public ReadOnly Property SecurityZone As SecurityZone

        Private Sub New(zone As SecurityZone)
            SecurityZone = zone
        End Sub

        ''' <summary>Files are on this computer; loopback and dotless hosts are on the intranet; others are on the Internet.</summary>
        Public Shared Function CreateFromUrl(url As String) As Zone
            Dim uri As Uri = Nothing
            If Not Uri.TryCreate(url, UriKind.Absolute, uri) Then Return New Zone(SecurityZone.NoZone)
            If uri.IsFile Then Return New Zone(SecurityZone.MyComputer)
            If uri.IsLoopback OrElse Not uri.Host.Contains(".") Then Return New Zone(SecurityZone.Intranet)
            Return New Zone(SecurityZone.Internet)
        End Function
    End Class

End Namespace
