Namespace TestControl

    ''' <summary>
    ''' Where tests and the device write their text. There are three windows; the other names are
    ''' aliases of them.
    ''' </summary>
    Public Interface IReporter

        Enum ReportWindows
            ''' <summary>Detailed results.</summary>
            Upper = 0
            Main = 0
            RESULT = 0
            RESULTS = 0
            ''' <summary>Snapshot; the test clears it itself when it needs to.</summary>
            Lower = 1
            Rep1 = 1
            TEST_SPECIFIC = 1
            ''' <summary>Control and log: progress, warnings and errors.</summary>
            Control = 2
            LOG = 2
            Command = 2
            Console = 2
            [Error] = 2
            ERROR_WND = 2
            Errors = 2
            WARNING = 2
            Information2 = 2
        End Enum

        ''' <summary>Appends a line to the window, the results window when none is given.</summary>
        Sub Report(Optional ByVal aWindow As ReportWindows = ReportWindows.Main, Optional ByVal aText As String = "")

        ''' <summary>Appends String.Format(aFormat, aValue) followed by the 32 bits of aValue.</summary>
        Sub ReportBits(ByVal aWindow As ReportWindows, ByVal aFormat As String, ByVal aValue As UInteger)

        Sub Clear(ByVal aWindow As ReportWindows)

        ''' <summary>The window the user chose to view: Main (results) or Lower (snapshot).</summary>
        ReadOnly Property ActiveReportWindow As ReportWindows

    End Interface

End Namespace
