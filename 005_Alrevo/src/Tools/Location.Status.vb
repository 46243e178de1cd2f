Namespace Tools
Partial Public Class Location
    ' Fasst als Enumeration den aktuellen Status des Location API zusammen.
    Public Enum Status
        ''' <summary>
        ''' Values arrive converted from PositionStatus by number, with Ready as 0 and NotAvailable
        ''' as 5. Keep this order and count unchanged.
        ''' </summary>
        Ready
        ''' <summary>Initialisierung.</summary>
        Initializing
        ''' <summary>Die Quellen sind funktionsbereit aber es gibt noch keine Daten.</summary>
        NoData
        ''' <summary>Das Gerät ist nicht verfügbar oder der Benutzer hat die Rechte für Location nicht erteilt.</summary>
        Disabled
        ''' <summary>Der Service wurde nicht initialisiert.</summary>
        NotInitialized
        ''' <summary>Das System bietet dieses Feature nicht an.</summary>
        NotAvailable
    End Enum

End Class
End Namespace
