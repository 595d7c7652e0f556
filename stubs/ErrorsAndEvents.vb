' Stand-in for the host's library ErrorsAndEvents, which is not to be had: only what the plug-in uses.
Namespace ErrorsAndEvents

    Public Class Dcs_DataPullSessionInfo

        ''' <summary>
        ''' One sample entry of a data-pull session: what the translator read, how it validated and
        ''' what it loaded.
        ''' </summary>
        Public Class Dcs_DataPullSession_ChildInfo
            Public DPSessionParentID As Integer
            Public LoadType As String
            Public FileFormatValidity As String
            Public ReportSentMessage As String
            Public S_SequenceNumber As String
            Public S_DateTime As DateTime
            Public TranslationStartDateTime As DateTime
            Public TranslationEndDateTime As DateTime
            Public LoadEndDateTime As DateTime
            Public Status As Integer
            Public NumNominals As Integer
            Public FeaturesRead As Integer
            Public FeaturesLoaded As Integer
            Public NumFeatureMatch As Integer
            Public NumProximityMatch As Integer
            Public NumInSpecMatch As Integer
            Public PercentFeatureMatch As Double
            Public PercentProximityMatch As Double
            Public PercentInSpecMatch As Double
            Private ConnString As String

            ''' <summary>
            ''' Ties the entry to the host's database. Nothing more is known of it: the stand-in keeps
            ''' the connection string.
            ''' </summary>
            Public Sub InitChild(ConnString As String)
                Me.ConnString = ConnString
            End Sub
        End Class

    End Class

End Namespace
