' Starts socat with two links in a temp folder, serves the stand-in printer on one end with a
' StringWriter as its paper, and opens AClas on the other.
Public Class PrinterFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly mPaper As New StringWriter
    Public ReadOnly Printer As AClas
    Private ReadOnly mSocat As Process

    Sub New()
        mSocat = StartSocat(Folder)
        Dim standIn As New Stubs.FiscalPrinter(Folder & "/printer", mPaper)
        Call New Thread(AddressOf standIn.Serve) With {.IsBackground = True}.Start()
        Printer = New AClas(Folder & "/pos", 9600, Parity.None, 8, StopBits.One)
        Printer.Connect()
    End Sub

    ''' <summary>Links the two ends of a new pseudo-terminal pair as folder/printer and folder/pos.</summary>
    Public Shared Function StartSocat(folder As String) As Process
        Dim socat As Process = Process.Start("socat", $"pty,raw,echo=0,link={folder}/printer pty,raw,echo=0,link={folder}/pos")
        Do Until File.Exists(folder & "/printer") AndAlso File.Exists(folder & "/pos")
            Thread.Sleep(50)
        Loop
        Return socat
    End Function

    ''' <summary>What the stand-in printed since the last call.</summary>
    Public Function TakePaper() As String
        Dim text As String = mPaper.ToString()
        mPaper.GetStringBuilder().Clear()
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Printer.DisConnect()
        mSocat.Kill()
        Directory.Delete(Folder, True)
    End Sub

End Class

<CollectionDefinition("Printer")>
Public Class PrinterCollection
    Implements ICollectionFixture(Of PrinterFixture)
End Class
