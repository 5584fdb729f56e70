' Stand-in for the fiscal printer that AClas drives: the device can't be had here, so this plain
' program answers AClas's requests on one serial port (one end of a socat pseudo-terminal pair).
' It is written from what AClas sends and reads. What it prints, and its customer display, go to
' the TextWriter it is given.
Public Class FiscalPrinter
    Const SOH As Byte = &H1
    Const ETX As Byte = &H3

    Private ReadOnly mPort As SerialPort
    Private ReadOnly mPaper As TextWriter
    Private ReadOnly mPasswords(20) As String
    Private ReadOnly mNames(20) As String
    Private ReadOnly mDepartments As New Dictionary(Of String, String)
    Private ReadOnly mTaxRates As New Dictionary(Of String, Decimal) From {{"A", 18D}, {"B", 8D}, {"C", 0D}}
    Private mClockOffset As TimeSpan
    Private mAllReceipts, mFiscalReceipts, mDayCount As Integer
    Private mReceipt As List(Of String) ' the open fiscal receipt's lines, Nothing when none is open
    Private mLastReceipt As New List(Of String)
    Private mIsReturn, mNonFiscalOpen As Boolean
    Private mSum, mPaid, mDayTotal As Decimal

    Public Shared Sub Main(args As String())
        Console.WriteLine($"Fiscal printer stand-in on {args(0)}")
        Call New FiscalPrinter(args(0), Console.Out).Serve()
    End Sub

    ''' <summary>Opens the port; Serve then answers on it.</summary>
    Sub New(portName As String, paper As TextWriter)
        mPaper = paper
        For id As Integer = 1 To 20
            mPasswords(id) = "0000"
            mNames(id) = "Operator " & id
        Next
        mPort = New SerialPort(portName)
        mPort.Open()
    End Sub

    ''' <summary>Reads packets from SOH to ETX and answers each, until the port fails.</summary>
    Public Sub Serve()
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Dim packet As New List(Of Byte)
        Do
            Dim b As Integer
            Try
                b = mPort.ReadByte()
            Catch ex As Exception
                Return
            End Try
            If b = SOH Then packet.Clear()
            packet.Add(CByte(b))
            If b = ETX AndAlso packet(0) = SOH Then
                Answer(packet.ToArray())
                packet.Clear()
            End If
        Loop
    End Sub

    ' The sum of the bytes as four nibbles, each + 0x30.
    Private Shared Function Checksum(bytes As Byte()) As Byte()
        Dim sum As Integer = bytes.Sum(Function(b) CInt(b))
        Return {12, 8, 4, 0}.Select(Function(s) CByte(((sum >> s) And &HF) + &H30)).ToArray()
    End Function

    ' Request: SOH LEN SEQ CMD data SEP BCC(4) ETX. Reply: SOH LEN SEQ CMD data 04 status(6) SEP BCC(4) ETX.
    Private Sub Answer(packet As Byte())
        Dim body As Byte() = packet.Skip(1).Take(packet.Length - 6).ToArray() ' LEN to SEP
        If packet.Length < 10 OrElse packet(1) <> &H20 + body.Length OrElse
           Not Checksum(body).SequenceEqual(packet.Skip(packet.Length - 5).Take(4)) Then
            mPaper.WriteLine("! packet with a wrong LEN or BCC, not answered")
            Return
        End If
        Dim data As String
        Try
            data = Handle(packet(3), Encoding.Latin1.GetString(packet, 4, packet.Length - 10))
        Catch ex As Exception
            data = "F"
        End Try
        Dim reply As New List(Of Byte) From {0, packet(2), packet(3)}
        reply.AddRange(Encoding.Latin1.GetBytes(data))
        reply.Add(&H4)
        reply.AddRange(Status())
        reply.Add(&H5)
        reply(0) = CByte(&H20 + reply.Count)
        reply.AddRange(Checksum(reply.ToArray()))
        reply.Insert(0, SOH)
        reply.Add(ETX)
        mPort.Write(reply.ToArray(), 0, reply.Count)
    End Sub

    ' Six status bytes: byte 2 flags an open fiscal (bit 3) or non-fiscal (bit 5) receipt.
    Private Function Status() As Byte()
        Return {0, 0, CByte(If(mReceipt IsNot Nothing, &H8, 0) Or If(mNonFiscalOpen, &H20, 0)), 0, 0, 0}
    End Function

    ' Reply data holds no byte 04 and none over 7F, so a counter skips the numbers that would.
    Private Shared Function NextNumber(number As Integer) As Integer
        Do
            number += 1
        Loop While BitConverter.GetBytes(number).Any(Function(b) b = 4 OrElse b > &H7F)
        Return number
    End Function

    Private Sub Print(line As String)
        mPaper.WriteLine(line)
        mReceipt?.Add(line)
    End Sub

    Private Function Handle(cmd As Byte, data As String) As String
        Dim fields As String() = data.Split(","c)
        Select Case cmd
            Case &H24 ' login "id,password"
                Return If(mPasswords(CInt(fields(0))) = fields(1), "P", "F")
            Case &H65, &H66 ' set password "id,old,new", set name "id,password,name"
                Dim id As Integer = CInt(fields(0))
                If mPasswords(id) <> fields(1) Then Return "F"
                If cmd = &H65 Then mPasswords(id) = fields(2) Else mNames(id) = String.Join(",", fields.Skip(2))
            Case &H69 ' operators report
                Print("OPERATORS REPORT")
                For id As Integer = 1 To 20
                    Print($"{id} {mNames(id)}")
                Next
            Case &H26 ' open non-fiscal receipt
                mNonFiscalOpen = True
                mAllReceipts = NextNumber(mAllReceipts)
            Case &H2A ' non-fiscal text
                Print(data)
            Case &H27 ' close non-fiscal receipt
                mNonFiscalOpen = False
            Case &H2C ' feed "n"
                For i As Integer = 1 To CInt(data)
                    Print("")
                Next
            Case &H30 ' open fiscal receipt "<type><TIN>"
                mReceipt = New List(Of String)
                mIsReturn = data.StartsWith("2")
                mSum = 0D
                mPaid = 0D
                mAllReceipts = NextNumber(mAllReceipts)
                mFiscalReceipts = NextNumber(mFiscalReceipts)
                Print(If(mIsReturn, "RETURN RECEIPT ", "FISCAL RECEIPT ") & mFiscalReceipts & If(data.Length > 1, " TIN " & data.Substring(1), ""))
                Return Encoding.Latin1.GetString(BitConverter.GetBytes(mAllReceipts).Concat(BitConverter.GetBytes(mFiscalReceipts)).ToArray())
            Case &H31, &H34 ' sale "text TAB dep TAB price[*qty][,±percent|;±amount]", 34 also on the display
                If mReceipt Is Nothing Then Return "F"
                Dim parts As String() = data.Split(vbTab)
                Dim m As Match = Regex.Match(parts(2), "^([\d.]+)(?:\*([\d.]+))?(?:,([+-][\d.]+)|;([+-][\d.]+))?$")
                Dim price As Decimal = Decimal.Parse(m.Groups(1).Value)
                Dim qty As Decimal = If(m.Groups(2).Success, Decimal.Parse(m.Groups(2).Value), 1D)
                Dim amount As Decimal = price * qty
                If m.Groups(3).Success Then amount += amount * Decimal.Parse(m.Groups(3).Value) / 100D
                If m.Groups(4).Success Then amount += Decimal.Parse(m.Groups(4).Value)
                amount = Math.Round(amount, 2)
                mSum += amount
                Dim department As String = If(mDepartments.ContainsKey(parts(1)), mDepartments(parts(1)), "DEP " & parts(1))
                Print($"{parts(0).Replace(vbLf, " ")} [{department}] {price:0.00} x {qty:0.###} = {amount:0.00}")
                If cmd = &H34 Then mPaper.WriteLine($"DISPLAY: {parts(0)} {mSum:0.00}")
            Case &H35 ' total "text TAB <P cash|N card>[amount]"
                If mReceipt Is Nothing Then Return "F"
                Dim payment As String = data.Split(vbTab)(1)
                Dim amount As Decimal = If(payment.Length > 1, Decimal.Parse(payment.Substring(1)), mSum - mPaid)
                mPaid += amount
                Print($"{If(payment.StartsWith("N"), "CARD", "CASH")} {amount:0.00}")
                Return If(mPaid < mSum, $"D{mSum - mPaid:0.00}", $"R{mPaid - mSum:0.00}")
            Case &H38 ' close fiscal receipt
                If mReceipt Is Nothing Then Return "F"
                Print($"TOTAL {mSum:0.00}")
                mDayCount += 1
                mDayTotal += If(mIsReturn, -mSum, mSum)
                mLastReceipt = mReceipt
                mReceipt = Nothing
                Return $"{mAllReceipts},{mFiscalReceipts}"
            Case &H3C ' cancel fiscal receipt
                mReceipt = Nothing
                Print("RECEIPT CANCELLED")
            Case &H3D ' set clock "DD-MM-YY HH:MM:SS"
                mClockOffset = DateTime.ParseExact(data, "dd-MM-yy HH:mm:ss", Nothing) - DateTime.Now
            Case &H3E ' clock
                Return (DateTime.Now + mClockOffset).ToString("dd-MM-yy HH:mm:ss")
            Case &H3F ' clock on the display
                mPaper.WriteLine($"DISPLAY: {DateTime.Now + mClockOffset:dd-MM-yy HH:mm:ss}")
            Case &H45 ' daily report: "0" Z, none X
                Print($"{If(data = "0", "Z", "X")} REPORT: RECEIPTS {mDayCount} TOTAL {mDayTotal:0.00}")
                If data = "0" Then
                    mDayCount = 0
                    mDayTotal = 0D
                End If
            Case &H4A ' status
                Return Encoding.Latin1.GetString(Status())
            Case &H57 ' department "dep,taxGroup,limit,price,name[LF line2]"
                fields = data.Split(","c, 5)
                If Not mTaxRates.ContainsKey(fields(1)) Then Return "F"
                mDepartments(fields(0)) = fields(4).Replace(vbLf, " ")
            Case &H61 ' tax rates
                Return String.Join(",", mTaxRates.Select(Function(t) $"{t.Key} {t.Value:0.00}"))
            Case &H6D ' duplicate of the last receipt "n"
                For i As Integer = 1 To CInt(data)
                    mPaper.WriteLine("DUPLICATE")
                    mLastReceipt.ForEach(AddressOf mPaper.WriteLine)
                Next
            Case Else
                Return "F"
        End Select
        Return "P"
    End Function

End Class
