' Drives a device over a serial port by sending framed command packets and reading back one reply
' per command. Each public operation formats its arguments into a data string and passes it to
' SendAndReceive. SendAndReceive builds the frame with BuildRequest, writes it, waits Delay
' milliseconds, and hands the raw reply to ParseResponseData, which returns the bytes between the
' reply header and the first DIVIDER. Connect must open the port before any command is sent. The
' instance fields SENDPACK_LEN, SEQ, BCC and sCOMData are rewritten on every exchange, and the
' sequence counter is shared by all instances.
Imports System.Text
Imports Utilities
Imports System.IO.Ports
Imports System.Threading
Imports System.IO

Public Class AClas
    ''' <summary>
    ''' Created by the constructor but left closed; every command fails until Connect has opened it.
    ''' </summary>
    Private mPort As SerialPort = Nothing

#Region "Variables"

    ''' <summary>
    ''' SOH starts each frame, SEP closes the data, and ETX ends the frame; in a reply, DIVIDER
    ''' marks the end of the data that ParseResponseData returns.
    ''' </summary>
    Const SOH As Byte = &H1
    ''' <summary>
    ''' Rewritten by BuildRequest on every request, together with SEQ and BCC, and read back within
    ''' that same call.
    ''' </summary>
    Dim SENDPACK_LEN As Byte
    Dim RECEIVEPACK_LEN As Byte = 42

    Dim SEQ As Byte
    Const SEP As Byte = &H5
    Const DIVIDER As Byte = &H4
    Dim STATUS As Byte()
    Dim DATA As Byte()
    Dim BCC As Byte()
    Const ETX As Byte = &H3

    Dim mErrorOccurred As Boolean = False
    Dim mDeviceStatus As Integer = 0

    'Response prompts
    ReadOnly NAK As Byte = &H15
    ReadOnly SYN As Byte = &H16
    'Base for the packet length
    ReadOnly Offset As Byte = &H20
    'Length of fields
    ReadOnly LenLEN As Byte = 1
    ''' <summary>
    ''' These four one-byte fields, plus Offset and the data length, make up the LEN byte. Empty
    ''' data gives 4 + 0x20 = 0x24.
    ''' </summary>
    ReadOnly LenSEQ As Byte = 1
    ReadOnly LenCMD As Byte = 1
    ReadOnly LenSEP As Byte = 1
    'Property variables to open SerialPort
    Public PortName As String = ""
    ''' <summary>
    ''' These settings are copied into the SerialPort only by the constructor, so changing them
    ''' later does not reconfigure an existing port.
    ''' </summary>
    Public BaudRate As Integer
    Public Parity As Parity
    Public DataBits As Integer
    Public StopBits As StopBits
    ''' <summary>
    ''' Read again at every exchange. Assigning it directly skips the constructor's 250–500 check,
    ''' which PrintReceipt relies on when it sets 1500 for closing a receipt.
    ''' </summary>
    Public Delay As Integer = 250
    ''' <summary>
    ''' Holds the raw text of the most recent reply; it is emptied at the start of each
    ''' SendAndReceive.
    ''' </summary>
    Private sCOMData As String = ""

#End Region

#Region "ENUMs"

    ''' <summary>
    ''' Single-bit masks that DeviceStatus tests against each status byte.
    ''' </summary>
    Private Enum Bits As Byte
        bit0 = &H1
        bit1 = &H2
        bit2 = &H4
        bit3 = &H8
        bit4 = &H10
        bit5 = &H20
        bit6 = &H40
        bit7 = &H80
    End Enum


    ''' <summary>
    ''' Limits used to cut text and validate ids. QTY_PERC and PRICE_PREC are the decimal places
    ''' passed to Round, and PRICE_LEN is the character count that Round keeps.
    ''' </summary>
    Private Structure FDConstants
        Public Const COMMENT_LEN As Integer = 30
        Public Const NAME_LEN As Integer = 20
        Public Const DEPT_MAX_CNT As Integer = 50
        Public Const OPER_MAX_CNT As Integer = 20
        Public Const OPER_MAX_PASS As Integer = 4
        Public Const CUSTOMER_TIN_LEN As Integer = 10
        Public Const QTY_PERC As Integer = 3
        Public Const PRICE_PREC As Integer = 2
        Public Const PRICE_LEN As Integer = 8
    End Structure

    ''' <summary>
    ''' Each value is sent as the CMD byte of the request frame.
    ''' </summary>
    Private Enum Commands As Byte
        Feed = &H2C                   '(1,3)       +
        SetDateAndTime = &H3D                   '(2,20)      +
        GetDateAndTime = &H3E                   '(2,20)      +
        DisplayDateAndTime = &H3F                   '(9,0)       +
        FDStatus = &H4A                   '(6,20)
        SetOperatorPassword = &H65                   '(9,0)       +
        SetOperatorName = &H66                   '(9,0)       +
        ReportByOperators = &H69                   '(5,V-Long)  +
        OpenNonFiscal = &H26                   '(2,0)       +
        PrintNonFiscalText = &H2A                   '(9,0)       +
        CloseNonFiscal = &H27                   '(2,1)       +
        OpenFiscal = &H30                   '(8,0)       =
        CashierLogIn = &H24                   '(2,1)       +
        Department = &H57                   '(9,0)       +
        Sale = &H31                   '(9,0)       =
        TaxRates = &H61                   '(2,10)      +
        SaleByPLU = &H3A                   '(Short,1)   +   different from sale
        SubTotal = &H33                   '(3,3)       +
        SaleAndDisplay = &H34                   '(9,0)       +
        Total = &H35                   '(5,V-Long)  +
        PrintFiscalText = &H36                   '(9,0)       +
        CancelReceipt = &H3C                   '(9,0)       +
        CloseFiscal = &H38                   '(5,V-Long)  +
        PrintDuplicateDocument = &H6D                   '(9,0)       +
        DailyFinReport = &H45                   '(5,V-Long)  +
    End Enum

#End Region

#Region "Basic Functions"

    Sub New(portName As String, baudRate As Integer, parity As Ports.Parity, dataBits As Integer, stopBits As Ports.StopBits,
            Optional millisecondsDelay As Integer = 250)

        Me.PortName = portName
        Me.BaudRate = baudRate
        Me.Parity = parity
        Me.DataBits = dataBits
        Me.StopBits = stopBits

        ' The delay is replaced rather than clamped: 600 becomes 250, not 500, while 400 is kept.
        If (millisecondsDelay < 250) OrElse (millisecondsDelay > 500) Then
            millisecondsDelay = 250
        End If

        Me.Delay = millisecondsDelay

        ' Only constructs the port; opening it is left to Connect.
        mPort = New SerialPort(portName, baudRate, parity, dataBits, stopBits)
    End Sub

    Public Sub Connect()
        Try
            ' Calling Connect on a port that is already open does nothing, so repeated calls are
            ' harmless.
            If mPort.IsOpen Then
                Return
            Else
                mPort.Open()
            End If
        Catch ex As Exception
            ' Whatever the failure, the caller receives a plain Exception that carries only the
            ' original message.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Sub DisConnect()
        Try
            If mPort.IsOpen Then
                mPort.Close()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so every instance draws from one counter. GetSequence returns 0x21, 0x22 … 0x7F,
    ''' then 0x20, then starts again at 0x21.
    ''' </summary>
    Private Shared mSequence As Byte = &H20
    Private Function GetSequence() As Byte
        If mSequence < &H7F Then
            mSequence += &H1
        Else
            mSequence = &H20
        End If

        Return mSequence
    End Function

    ''' <summary>
    ''' Builds the frame SOH, LEN, SEQ, CMD, data, SEP, four checksum characters and ETX. Each call
    ''' also advances the shared sequence and overwrites SENDPACK_LEN, SEQ and BCC.
    ''' </summary>
    Private Function BuildRequest(cmd As Byte, Optional data As String = "") As Byte()

        ' UTF-16 encoding followed by RemoveSecondBytes leaves one byte per character: ASCII text
        ' passes through unchanged, and any character above U+00FF keeps only its low byte.
        Dim DataBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(data)
        'Convert from 16 to 8 bit
        DataBytes = RemoveSecondBytes(DataBytes)

        ' The sum is Byte arithmetic, so LEN can describe at most 219 data bytes. One data byte
        ' gives 1+1+1+1+1+0x20 = 0x25.
        SENDPACK_LEN = LenLEN + LenSEQ + LenCMD + CType(DataBytes.Length(), Byte) + LenSEP + Offset

        SEQ = GetSequence()
        ' The checksum covers LEN, SEQ, CMD, SEP and every data byte, but not SOH or ETX.
        Dim BCCsum As Integer = Convert.ToInt32(SENDPACK_LEN) + Convert.ToInt32(SEQ) + Convert.ToInt32(cmd) + Convert.ToInt32(SEP)
        Dim BCC0, BCC1, BCC2, BCC3 As Byte
        'Calculating checksum
        For Each b As Byte In DataBytes
            BCCsum += b
        Next
        'Take every half-byte and convert to ascii by adding &h30
        BCC0 = (BCCsum And &HF000) >> &HC
        BCC1 = (BCCsum And &HF00) >> &H8
        BCC2 = (BCCsum And &HF0) >> &H4
        BCC3 = BCCsum And &HF

        ' Each nibble becomes a character from 0x30 to 0x3F. Feed with "1" and SEQ 0x21 sums
        ' 0x25+0x21+0x2C+0x05+0x31 = 0xA8, which is sent as "00:8".
        BCC0 += &H30
        BCC1 += &H30
        BCC2 += &H30
        BCC3 += &H30

        BCC = {BCC0, BCC1, BCC2, BCC3}


        ' The frame is always 10 bytes plus the data length.
        Using mst As New MemoryStream
            Dim bw As New BinaryWriter(mst)
            bw.Write(SOH)            '1
            bw.Write(SENDPACK_LEN)   '1   + (1)
            bw.Write(SEQ)            '1   + (1)
            bw.Write(cmd)            '1   + (1)
            bw.Write(DataBytes)      'LEN_D
            bw.Write(SEP)            '1
            bw.Write(BCC)            '4
            bw.Write(ETX)            '1
            Return mst.ToArray
        End Using

    End Function

    ''' <summary>
    ''' Keeps the bytes at even indexes, which are the low bytes of little-endian UTF-16 code units.
    ''' For example, {0x41,0x00,0x42,0x00} becomes {0x41,0x42}.
    ''' </summary>
    Private Function RemoveSecondBytes(arr As Byte()) As Byte()
        Using mst As New MemoryStream
            Dim bw As New BinaryWriter(mst)
            For t As Integer = 0 To arr.Length - 1 Step 2
                bw.Write(arr(t))
            Next
            Return mst.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Returns the reply bytes that lie between the header and the first DIVIDER. It returns
    ''' Nothing for blank input, when no SOH turns up, when the reply is too short, when there is no
    ''' DIVIDER, or when the data is empty.
    ''' </summary>
    Private Function ParseResponseData(response As String) As Byte()


        If String.IsNullOrWhiteSpace(response) Then Return Nothing

        ' ASCII decoding turns any character above 0x7F into '?', so only 7-bit reply bytes
        ' survive unchanged.
        Dim dataBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(response)

        Dim idxOfSOH = Array.FindIndex(Of Byte)(dataBytes, 0, Function(x) (x = SOH))

        ' With no SOH in the buffer this keeps reading until one arrives, discarding what was read
        ' before. Once nothing has arrived for twice Delay, Nothing is returned.
        Dim deadline As Date = Now.AddMilliseconds(2 * Delay)
        While idxOfSOH = -1

            If Now > deadline Then Return Nothing
            response = mPort.ReadExisting()
            If response <> "" Then deadline = Now.AddMilliseconds(2 * Delay)
            dataBytes = System.Text.Encoding.ASCII.GetBytes(response)
            idxOfSOH = Array.FindIndex(Of Byte)(dataBytes, 0, Function(x) (x = SOH))

        End While


        'Array cut at [idxOfSOH] position
        Dim newByteArr As Byte() = New Byte(dataBytes.Length - idxOfSOH - 1) {}

        ' Everything before the SOH is dropped, so stray bytes ahead of the frame do not shift the
        ' field positions.
        Array.Copy(dataBytes, idxOfSOH, newByteArr, 0, dataBytes.Length - idxOfSOH)
        'Commit the change
        dataBytes = newByteArr

        ' A buffer of two or three bytes also reaches Nothing, through the final Return below.
        If dataBytes.Length() <= 1 Then
            Return Nothing
        End If


        If dataBytes.Length() > 3 Then
            ' The search starts after SOH and the three bytes that follow it. If no DIVIDER is
            ' found, this gives -1 - 4 = -5, and a DIVIDER right at index 4 gives 0; both cases
            ' return Nothing.
            Dim dataLen As Integer = Array.FindIndex(Of Byte)(dataBytes, 4, Function(x) (x = DIVIDER)) - 4

            If (dataLen > 0) Then
                Dim dataArr As Byte() = New Byte(dataLen - 1) {}
                ' DIVIDER equals 4 here, so the copy starts at index 4, the first byte after the
                ' header.
                Array.Copy(dataBytes, DIVIDER, dataArr, 0, dataLen)
                Return dataArr
            End If
            Return Nothing
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' The reply is read once, after Delay, or after twice Delay if nothing had arrived by then.
    ''' Bytes arriving later are not part of this reply, and are dropped before the next request.
    ''' </summary>
    Private Function SendAndReceive(OpCode As Commands, Optional Data As String = "") As Byte()
        Try
            ' Cleared first so that a failed exchange does not leave the previous reply behind.
            sCOMData = ""

            Dim request As Byte() = BuildRequest(OpCode, Data)
            'Send Data
            If request.Length Then
                ' Interact with Pos
                mPort.DiscardInBuffer()
                ' The discard that comes just before this drops leftovers of earlier replies, so
                ' the read below sees only bytes sent after this request.
                mPort.Write(request, 0, request.Length())
                ' Wait
                Thread.Sleep(Delay)

                ' Sleep again if nothing arrived yet
                If (mPort.BytesToRead() = 0) Then
                    Thread.Sleep(Delay)
                End If

                ' Read Response
                sCOMData = mPort.ReadExisting()

                'Clear the buffer
                mPort.BaseStream.Flush()

                ' The reply is read exactly once. If ParseResponseData finds no SOH in it, that
                ' method keeps polling the port itself.
                Return ParseResponseData(sCOMData)

            End If

            Return Nothing

        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Operators"

    ''' <summary>
    ''' Validates the id (1 to 20) and the trimmed password (at most 4 characters), then sends
    ''' "id,password". Only a reply whose first data byte is 'F' is treated as a failure; no reply
    ''' at all passes silently.
    ''' </summary>
    Public Sub OperatorLogin(OperatorID As Integer, OperatorPassword As String)

        OperatorPassword = OperatorPassword.Trim()

        If OperatorID < 1 OrElse OperatorID > FDConstants.OPER_MAX_CNT Then
            Throw New AClasException(200)
        End If

        If OperatorPassword.Length > FDConstants.OPER_MAX_PASS Then
            Throw New AClasException(201)
        End If

        ' Operator 3 with password " 12 " sends "3,12".
        Dim data As Byte() = SendAndReceive(Commands.CashierLogIn, $"{OperatorID},{OperatorPassword}")

        If ((data IsNot Nothing) AndAlso (data.Length > 0) AndAlso
            ((Chr(data(0))) = "F")) Then

            Throw New AClasException(316)

        End If

        Return

    End Sub

#End Region

#Region "NonFiscal"

    ''' <summary>
    ''' Sends open, text and close as three separate exchanges in that order; every reply is
    ''' ignored, so a failed open does not stop the other two.
    ''' </summary>
    Public Sub PrintNonFiscalText(Text As String)
        SendAndReceive(Commands.OpenNonFiscal)
        SendAndReceive(Commands.PrintNonFiscalText, Text)
        SendAndReceive(Commands.CloseNonFiscal)
    End Sub

#End Region

#Region "Fiscal Receipt Functions"

    ''' <summary>
    ''' Any type other than 1 is sent as 2. The ByRef counters are set only when the reply carries
    ''' at least 8 data bytes; otherwise they keep the caller's values.
    ''' </summary>
    Public Sub OpenReceipt(type As Integer, CustomerTIN As String, Optional ByRef AllReceipt As Integer = Nothing, Optional ByRef FiscReceipt As Integer = Nothing)

        CustomerTIN = CustomerTIN.Trim()

        If type <> 1 Then
            type = 2
        End If

        ' Type and TIN are joined with no separator: type 1 with TIN "123" sends "1123".
        Dim data As Byte() = SendAndReceive(Commands.OpenFiscal, CStr(type) & CustomerTIN)

        If ((data IsNot Nothing) AndAlso (data.Length >= 8)) Then

            ' Both counters are read as raw Int32 values in BitConverter's byte order from the
            ' first 8 data bytes.
            AllReceipt = BitConverter.ToInt32(data, 0)
            FiscReceipt = BitConverter.ToInt32(data, 4)

        End If

    End Sub

    Public Sub CancleReceipt()
        SendAndReceive(Commands.CancelReceipt)
    End Sub

    ''' <summary>
    ''' Sends "Text1[LF Text2]&lt;TAB&gt;mode[amount]" and reads back a code character followed by a
    ''' decimal amount.
    ''' </summary>
    Public Sub Total(Optional Text1 As String = "", Optional Text2 As String = "", Optional PaymentMode As String = "P", Optional Amount As Decimal = Nothing, Optional ByRef PaidCode As String = "", Optional ByRef Change As Decimal = Nothing)

        Text1 = Left(Text1, FDConstants.COMMENT_LEN)

        If Not String.IsNullOrWhiteSpace(Text2) Then
            Text2 = vbLf & Left(Text2, FDConstants.COMMENT_LEN)
        End If

        Dim paymentKey As String = ""

        If Not String.IsNullOrWhiteSpace(PaymentMode) Then
            paymentKey = PaymentMode
        End If

        ' Nothing for a Decimal is 0, so a zero amount is left out. Mode "P" with 12.5 gives
        ' "P12.50", while mode "P" with 0 gives just "P".
        If Amount <> Nothing Then
            paymentKey = paymentKey & Round(Amount, FDConstants.PRICE_PREC, FDConstants.PRICE_LEN)
        End If

        '$Text1<LF>$Text2<TAB>$Tender$Amount
        Dim totalData As String = Text1 & Text2 & vbTab & paymentKey

        Dim answer As Byte() = SendAndReceive(Commands.Total, totalData)

        If answer IsNot Nothing Then
            ' The first data byte becomes PaidCode. The rest is parsed as an invariant decimal;
            ' when the rest is empty or does not parse, TryParse sets Change to 0.
            PaidCode = Chr(answer(0))
            Decimal.TryParse(System.Text.Encoding.ASCII.GetString(answer, 1, answer.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, Change)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Z and X reports use the same command; only the "0" data string separates them.
    ''' </summary>
    Public Sub ZReport()
        SendAndReceive(Commands.DailyFinReport, "0")
    End Sub

    Public Sub XReport()
        SendAndReceive(Commands.DailyFinReport)
    End Sub

    ''' <summary>
    ''' Opens the receipt, sends one sale per item, pays cash then card, and closes with a longer
    ''' delay. It returns the close reply's text after its first comma, or "" when there is no
    ''' reply.
    ''' </summary>
    Public Function PrintReceipt(items As List(Of Item), Optional isReturnReceipt As Boolean = False, Optional totalText1 As String = "", Optional totalText2 As String = "", Optional customerTIN As String = "", Optional amountCash As Decimal = Nothing, Optional amountCard As Decimal = Nothing, Optional ByRef paidCode As String = "", Optional ByRef change As Decimal = Nothing, Optional isShowOnDisplay As Boolean = True) As String

        Dim retDocNum As Integer = 0
        Dim retFiscalNum As Integer = 0

        ' Converting a Boolean to an integer in VB gives -1 for True, so a return receipt opens as
        ' type 1 - (-1) = 2 and a normal one as type 1.
        OpenReceipt(1 - isReturnReceipt, customerTIN, retDocNum, retFiscalNum)

        For Each item As Item In items

            If isShowOnDisplay Then
                ' Normal receipts send "-" and return receipts send "+" as the sign of any percent
                ' or absolute adjustment; with the default Percent of 0, no adjustment is sent at
                ' all.
                SaleAndDisplay(item.Department, item.Price, item.productName, If(isReturnReceipt, "+", "-"), item.Qty, item.Percent)
            Else
                Sale(item.Department, item.Price, item.productName, , If(isReturnReceipt, "+", "-"), item.Qty, item.Percent)
            End If

        Next

        ' A zero amount counts as Nothing, so that payment is skipped. When both amounts are zero,
        ' no Total is sent before closing.
        If (amountCash <> Nothing) Then
            Total(totalText1, totalText2, "P", amountCash, paidCode, change)

            If (paidCode = "F") Then
                Throw New AClasException("Error calculating total sum")
            End If

        End If

        If (amountCard <> Nothing) Then
            Total(totalText1, totalText2, "N", amountCard, paidCode, change)

            If paidCode = "F" Then
                Throw New AClasException("Error calculating total sum")
            End If
        End If

        ' Closing the receipt gets a longer wait. Delay is afterwards set back to its previous value.
        Dim previousDelay As Integer = Delay
        Delay = 1500
        Dim answer As Byte()
        Try
            answer = SendAndReceive(Commands.CloseFiscal)
        Finally
            Delay = previousDelay
        End Try

        Dim num As String = String.Empty
        If answer IsNot Nothing Then

            num = System.Text.Encoding.ASCII.GetString(answer)

            ' A reply of "12,0000345" returns "0000345". If there is no comma, or the comma is the
            ' first character, the whole text is returned.
            Dim ind As Integer = num.IndexOf(",")
            If (ind > 0) Then
                num = Right(num, num.Length() - ind - 1)

            End If

        End If

        Return num

    End Function

    ''' <summary>
    ''' Formats "name&lt;TAB&gt;department&lt;TAB&gt;price" with optional quantity and adjustment
    ''' suffixes. The name is cut to 20 characters, and a blank name is sent as "_".
    ''' </summary>
    Public Sub SaleAndDisplay(department As String, price As Decimal, Optional line As String = "", Optional sign As String = "-", Optional qty As Decimal = 1D, Optional percent As Decimal = 0D, Optional abs As Decimal = 0D)

        Dim sQty As String = String.Empty
        Dim sPercent As String = String.Empty
        Dim sAbs As String = String.Empty
        Dim sData As String = String.Empty

        line = Left(line, FDConstants.NAME_LEN)

        If String.IsNullOrWhiteSpace(line) Then
            line = "_"
        End If

        ' Any sign other than "-", including an empty one, is sent as "+".
        If sign <> "-" Then
            sign = "+"
        End If

        ' A quantity of 0 or 1 adds nothing. A quantity of 2.5 adds "*2.500".
        If (qty <> 0D) AndAlso (qty <> 1D) Then
            sQty = "*" & Round(qty, FDConstants.QTY_PERC, FDConstants.PRICE_LEN)
        End If

        ' A percent takes precedence, so abs is used only when percent is 0. Both are sent as
        ' magnitudes after the sign, so -10 with sign "-" gives ",-10.00".
        If (percent <> 0D) Then
            sPercent = "," & sign & Round(Math.Abs(percent), FDConstants.PRICE_PREC, FDConstants.PRICE_LEN)
        ElseIf (abs <> 0D) Then
            sAbs = ";" & sign & Round(Math.Abs(abs), FDConstants.PRICE_PREC, FDConstants.PRICE_LEN)
        End If

        ' Line "Bread", department "2", price 1.2 and abs 0.5 with sign "+" give
        ' "Bread<TAB>2<TAB>1.20;+0.50".
        sData = line & vbTab & department & vbTab & Round(price, FDConstants.PRICE_PREC, FDConstants.PRICE_LEN) & sQty & sPercent & sAbs

        SendAndReceive(Commands.SaleAndDisplay, sData)

    End Sub

    ''' <summary>
    ''' Builds the same line as SaleAndDisplay, but with up to two 30-character text lines and no
    ''' "_" substitute.
    ''' </summary>
    Public Sub Sale(department As String, price As Decimal, Optional text1 As String = "", Optional text2 As String = "", Optional sign As String = "-", Optional qty As Decimal = 1D, Optional percent As Decimal = 0D, Optional abs As Decimal = 0D)

        Dim sQty As String = String.Empty
        Dim sPercent As String = String.Empty
        Dim sAbs As String = String.Empty
        Dim sData As String = String.Empty

        text1 = Left(text1, FDConstants.COMMENT_LEN)

        If Not String.IsNullOrWhiteSpace(text2) Then
            text2 = vbLf & Left(text2, FDConstants.COMMENT_LEN)
        ElseIf String.IsNullOrWhiteSpace(text1) Then
            text2 = "2"
        End If

        If sign <> "-" Then
            sign = "+"
        End If

        If (qty <> 0D) AndAlso (qty <> 1D) Then
            sQty = "*" & Round(qty, FDConstants.QTY_PERC, FDConstants.PRICE_LEN)
        End If

        If (percent <> 0D) Then
            sPercent = "," & sign & Round(Math.Abs(percent), FDConstants.PRICE_PREC, FDConstants.PRICE_LEN)
        ElseIf (abs <> 0D) Then
            sAbs = ";" & sign & Round(Math.Abs(abs), FDConstants.PRICE_PREC, FDConstants.PRICE_LEN)
        End If

        ' Text1 "Milk", department "1", price 2.5, qty 3, percent 10 and sign "-"
        ' give "Milk<TAB>1<TAB>2.50*3.000,-10.00".
        sData = text1 & text2 & vbTab & department & vbTab & Round(price, FDConstants.PRICE_PREC, FDConstants.PRICE_LEN) & sQty & sPercent & sAbs

        SendAndReceive(Commands.Sale, sData)

    End Sub

#Region "Printing Functions"
    Public Sub SetDateAndTime([date] As String, hour As String)
        ' The date and the hour are joined with a single space, exactly as given.
        SendAndReceive(Commands.SetDateAndTime, [date] & Space(1) & hour)
    End Sub

    Public Sub GetDateAndTime(ByRef [date] As String, ByRef hour As String)

        Dim data As Byte() = SendAndReceive(Commands.GetDateAndTime)

        If data IsNot Nothing Then

            ' The first space-separated part becomes the date and the second becomes the hour. A
            ' missing part leaves the caller's value unchanged.
            Dim arr As String() = Split(System.Text.Encoding.ASCII.GetString(data), Space(1))

            If arr.Length > 0 Then
                [date] = arr.ElementAt(0)
            End If

            If arr.Length > 1 Then
                hour = arr.ElementAt(1)
            End If

        End If
    End Sub

    Public Sub DisplayDateAndTime()
        SendAndReceive(Commands.DisplayDateAndTime)
    End Sub

    Public Sub Feed(lines As Short)
        ' A count of 3 sends the data "3".
        SendAndReceive(Commands.Feed, CStr(lines))
    End Sub

    ''' <summary>
    ''' Returns the raw data bytes from the reply, or Nothing when the reply has none.
    ''' </summary>
    Public Function FDStatus() As Byte()
        Return SendAndReceive(Commands.FDStatus)
    End Function
#End Region

#Region "Operator Settings"

    ''' <summary>
    ''' Only the id is range-checked. The passwords are sent untrimmed and uncut as "id,old,new".
    ''' </summary>
    Public Sub SetOperatorPassword(operatorID As Integer, oldPassword As String, newPassword As String)
        If ((operatorID < 1) Or (operatorID > FDConstants.OPER_MAX_CNT)) Then
            Throw New AClasException(200)
        End If

        SendAndReceive(Commands.SetOperatorPassword, $"{operatorID},{oldPassword},{newPassword}")
    End Sub

    Public Sub SetOperatorName(operatorID As Integer, password As String, name As String)

        If ((operatorID < 1) Or (operatorID > FDConstants.OPER_MAX_CNT)) Then
            Throw New AClasException(200)
        End If

        ' The name is cut to 20 characters; the password is sent as given.
        name = Left(name, FDConstants.NAME_LEN)

        SendAndReceive(Commands.SetOperatorName, $"{operatorID},{password},{name}")

    End Sub

    Public Sub ReportByOpeators()
        SendAndReceive(Commands.ReportByOperators)
    End Sub

#End Region

#Region "Register Department"

    ''' <summary>
    ''' Department 3, tax group "A", limit 0, price 2.5 and line "Tea" send "3,A,0,2.5,Tea". The
    ''' price is written in invariant culture without Round, so its length is not limited.
    ''' </summary>
    Public Sub RegisterDep(department As Integer, taxGr As String, limit As Short, sPrice As Decimal, line1 As String, Optional line2 As String = "")

        Dim sData As String = CStr(department) & "," & taxGr & "," & CStr(limit) & "," & sPrice.ToString(CultureInfo.InvariantCulture) & "," & line1

        If Not String.IsNullOrWhiteSpace(line2) Then
            sData = sData & vbLf & line2
        End If

        SendAndReceive(Commands.Department, sData)

    End Sub

    ''' <summary>
    ''' Returns the reply data decoded as ASCII, or "" when there is none.
    ''' </summary>
    Public Function GetTaxRates() As String

        Dim data As Byte() = SendAndReceive(Commands.TaxRates)

        If data IsNot Nothing Then
            Return (System.Text.Encoding.ASCII.GetString(data))
        End If

        Return ""

    End Function

#End Region

#Region "Print Duplicate/Double Document"

    Public Sub PrintDuplicateDocument(Optional Count As Integer = 1)
        ' A count of 2 sends the data "2".
        SendAndReceive(Commands.PrintDuplicateDocument, CStr(Count))
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' The number has a point for its decimal mark in any culture, no digit grouping, and is cut
    ''' from the left to length characters. 123456.78 at two places gives "123456.78", which
    ''' becomes "123456.7" for length 8.
    ''' </summary>
    Public Function Round(number As Decimal, precision As Integer, length As Integer) As String
        Return Left(number.ToString("F" & precision, CultureInfo.InvariantCulture), length)
    End Function

    ''' <summary>
    ''' Checks status bytes 0, 1, 2, 4 and 5 in that order, and within each byte only the listed
    ''' bits, returning the first match. mErrorOccurred is reset first and then set only for some
    ''' matches. If an earlier byte matches, later bytes are never read; otherwise the array must
    ''' hold at least 6 bytes.
    ''' </summary>
    Private Function DeviceStatus(StatusBytes As Byte()) As FDStatusCodes

        Dim bytePos As Int16 = 0

        mErrorOccurred = False

        ' A nonzero And result counts as True. Byte 0 with 0x03 reports SYNTAX_ERROR, because bit
        ' 0 is tested before bit 1.
        If (StatusBytes(bytePos) And Bits.bit0) Then
            mErrorOccurred = True
            Return FDStatusCodes.SYNTAX_ERROR

        ElseIf (StatusBytes(bytePos) And Bits.bit1) Then
            mErrorOccurred = True
            Return FDStatusCodes.INVALID_COMMAND

        ElseIf (StatusBytes(bytePos) And Bits.bit2) Then
            Return FDStatusCodes.DATE_TIME_NOT_SET

        ElseIf (StatusBytes(bytePos) And Bits.bit3) Then
            Return FDStatusCodes.NO_EXTERNAL_DISPLAY

        ElseIf (StatusBytes(bytePos) And Bits.bit4) Then
            mErrorOccurred = True
            Return FDStatusCodes.PRINTING_MECHANISM_ERROR

        ElseIf (StatusBytes(bytePos) And Bits.bit5) Then
            Return FDStatusCodes.GENERAL_ERROR_0
        End If

        bytePos += 1

        If StatusBytes(bytePos) And Bits.bit0 Then
            Return FDStatusCodes.OFL_SUM_FIELDS

        ElseIf StatusBytes(bytePos) And Bits.bit1 Then
            Return FDStatusCodes.PROHIBITED_COMMAND_IN_CURRENT_MODE

        ElseIf StatusBytes(bytePos) And Bits.bit2 Then
            mErrorOccurred = True
            Return FDStatusCodes.RESET_MEMORY

        ElseIf StatusBytes(bytePos) And Bits.bit5 Then
            Return FDStatusCodes.ERROR_IN_CUTTER

        ElseIf StatusBytes(bytePos) And Bits.bit6 Then
            Return FDStatusCodes.WRONG_PASSWORD_1

        End If

        bytePos += 1

        If StatusBytes(bytePos) And Bits.bit0 Then
            mErrorOccurred = True
            Return FDStatusCodes.NO_PAPER

        ElseIf StatusBytes(bytePos) And Bits.bit1 Then
            Return FDStatusCodes.NOT_ENOUGH_PAPER

        ElseIf StatusBytes(bytePos) And Bits.bit2 Then
            Return FDStatusCodes.NO_PAPER_CONTROL_TAPE

        ElseIf StatusBytes(bytePos) And Bits.bit3 Then
            Return FDStatusCodes.FISCAL_RECEIPT_OPENED

        ElseIf StatusBytes(bytePos) And Bits.bit4 Then
            Return FDStatusCodes.INSUFFICIENT_PAPER_IN_EJT

        ElseIf StatusBytes(bytePos) And Bits.bit5 Then
            Return FDStatusCodes.NON_FISCAL_RECEIPT_OPENED

        ElseIf StatusBytes(bytePos) And Bits.bit6 Then
            Return FDStatusCodes.PRINT_DOCUMENT_ALLOWED

        End If

        bytePos += 1
        ' Byte 3 is skipped entirely.
        bytePos += 1

        If StatusBytes(bytePos) And Bits.bit0 Then
            mErrorOccurred = True
            Return FDStatusCodes.RECORD_ERROR_IN_FM

        ElseIf StatusBytes(bytePos) And Bits.bit2 Then
            Return FDStatusCodes.INVALID_RECORD_IN_FM

        ElseIf StatusBytes(bytePos) And Bits.bit3 Then
            Return FDStatusCodes.ROOM_FOR_LESS_THAN_50_RECORDS_IN_FM

        ElseIf StatusBytes(bytePos) And Bits.bit4 Then
            mErrorOccurred = True
            Return FDStatusCodes.FM_FULL

        ElseIf StatusBytes(bytePos) And Bits.bit5 Then
            mErrorOccurred = True
            Return FDStatusCodes.GENERAL_ERROR_4

        End If

        bytePos += 1

        If StatusBytes(bytePos) And Bits.bit0 Then
            mErrorOccurred = True
            Return FDStatusCodes.FM_OFL

        ElseIf StatusBytes(bytePos) And Bits.bit3 Then
            Return FDStatusCodes.FD_IN_USE

        ElseIf StatusBytes(bytePos) And Bits.bit4 Then
            Return FDStatusCodes.TAX_RATE_PROGRAMMED

        ElseIf StatusBytes(bytePos) And Bits.bit5 Then
            Return FDStatusCodes.MRC_PROGRAMMED

        ElseIf StatusBytes(bytePos) And Bits.bit6 Then
            Return FDStatusCodes.FM_READY

        End If

        ' Reached only when none of the tested bits is set; mErrorOccurred then stays False.
        Return FDStatusCodes.SUCCESS

    End Function

    Private Function GetLastError(StatusByte) As FDStatusCodes

        ' The top bit is masked off, so 0x85 and 0x05 are compared the same way. A match sets
        ' mErrorOccurred and returns the masked code.
        Dim ErrorCode = StatusByte And &H7F
        'Mask Error Bit
        If (ErrorCode = FDStatusCodes.OVERFLOW) OrElse
           (ErrorCode = FDStatusCodes.OFL_RECEIPT) OrElse
           (ErrorCode = FDStatusCodes.OFL_NUM_PAYM) OrElse
           (ErrorCode = FDStatusCodes.BEGIN_PAYMENT) OrElse
           (ErrorCode = FDStatusCodes.OPER_FORBIDDEN) OrElse
           (ErrorCode = FDStatusCodes.SALE_VAT_GROUP_FORBIDDEN) OrElse
           (ErrorCode = FDStatusCodes.TOO_MANY_SIGN) OrElse
           (ErrorCode = FDStatusCodes.SIGN_NOT_FIRST) OrElse
           (ErrorCode = FDStatusCodes.INCORRECT_KEY) OrElse
           (ErrorCode = FDStatusCodes.INCORRECT_VALUE) OrElse
           (ErrorCode = FDStatusCodes.FORBIDDEN_OPER) OrElse
           (ErrorCode = FDStatusCodes.FORBIDDEN_VOID) OrElse
           (ErrorCode = FDStatusCodes.WRONG_OPERATION) OrElse
           (ErrorCode = FDStatusCodes.WRONG_OPERATION_PAYMENT) OrElse
           (ErrorCode = FDStatusCodes.NO_STOCK) OrElse
           (ErrorCode = FDStatusCodes.NO_NAME) OrElse
           (ErrorCode = FDStatusCodes.FULL_FM) OrElse
           (ErrorCode = FDStatusCodes.INCORRECT_PASSWORD) OrElse
           (ErrorCode = FDStatusCodes.WRONG_FISCAL_REPORT_RANGE) OrElse
           (ErrorCode = FDStatusCodes.OFL_DAILY_REP) OrElse
           (ErrorCode = FDStatusCodes.OVERFLOW_24) OrElse
           (ErrorCode = FDStatusCodes.OFL_OPER_REP) OrElse
           (ErrorCode = FDStatusCodes.OFL_PLU_REP) OrElse
           (ErrorCode = FDStatusCodes.OVERFLOW_EJT) OrElse
           (ErrorCode = FDStatusCodes.NEED_DAILY_REP) OrElse
           (ErrorCode = FDStatusCodes.NEED_OPER_REP) OrElse
           (ErrorCode = FDStatusCodes.NEED_PLU_REP) OrElse
           (ErrorCode = FDStatusCodes.CHANGE_FORBIDDEN) OrElse
           (ErrorCode = FDStatusCodes.WRONG_PASSWORD) Then

            mErrorOccurred = True
            Return (StatusByte And &H7F)
        End If

        ' A code outside the list returns SUCCESS and leaves mErrorOccurred as it was.
        Return FDStatusCodes.SUCCESS

    End Function

#End Region

End Class
