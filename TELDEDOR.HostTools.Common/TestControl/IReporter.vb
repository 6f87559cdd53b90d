Namespace TestControl

    ''' <summary>
    ''' Where tests and the device write their text: one of three windows.
    ''' </summary>
    Public Interface IReporter

        Enum ReportWindows
            ''' <summary>Detailed results.</summary>
            RESULTS = 0
            ''' <summary>Snapshot; the test clears it itself when it needs to.</summary>
            TEST_SPECIFIC = 1
            ''' <summary>Control and log: progress, warnings and errors.</summary>
            LOG = 2
        End Enum

        ''' <summary>Appends a line to the window, the results window when none is given.</summary>
        Sub Report(Optional ByVal aWindow As ReportWindows = ReportWindows.RESULTS, Optional ByVal aText As String = "")

        ''' <summary>Appends String.Format(aFormat, aValue) followed by the 32 bits of aValue.</summary>
        Sub ReportBits(ByVal aWindow As ReportWindows, ByVal aFormat As String, ByVal aValue As UInteger)

        Sub Clear(ByVal aWindow As ReportWindows)

        ''' <summary>The window the user chose to view: RESULTS or TEST_SPECIFIC (snapshot).</summary>
        ReadOnly Property ActiveReportWindow As ReportWindows

    End Interface

End Namespace
