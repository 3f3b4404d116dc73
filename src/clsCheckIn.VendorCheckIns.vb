' Vendor check-in entry points. The Coliseum path first requires a market day, then reads the
' vendor's active booth rentals dated today. It maps each rental type to the daily, monthly or
' weekly routine and calls each needed routine once, after the connection is closed. The two
' Weltarex paths run no query: they always treat the check-in as weekly and hand the selected
' booths plus the ByRef accrecID and BookingLog to a weekly routine. Every function reports True
' only when each routine it actually called returned True.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Math
Imports System.Text
Imports System.Drawing.Graphics
Imports System.IO.TextReader

Partial Public Class clsCheckIn
#Region "Variables"

#End Region

#Region "Functions"

    Public Shared Function Coliseum_CheckInVendor(ByVal VendorId As String, ByVal DeviceId As String, ByVal PaymentAmount As String, ByVal UserId As String) As Boolean
        Dim connection As New SqlConnection(_connStr)
        Dim blnReturnValue As Boolean = False
        Dim adpGetScalarValue As New SqlDataAdapter
        Dim cmdGetScalarValue As New SqlCommand
        Dim StrSql As New StringBuilder
        Dim dstResult As New DataSet
        Dim intCount As Integer
        Dim intRentalType(1) As Integer
        Dim dblPaymentAmount As Double
        ' VendorId and UserId are parsed to Int32 and written back as strings, so "042" becomes
        ' "42". Non-numeric input throws here, outside the Try, and the exception reaches the
        ' caller instead of becoming a False result.
        VendorId = Convert.ToInt32(VendorId)
        dblPaymentAmount = Convert.ToDouble(PaymentAmount)
        UserId = Convert.ToInt32(UserId)
        Dim blnDailyRental As Boolean = False
        Dim blnMonthlyRental As Boolean = False
        Dim blnWeklyRental As Boolean = False
        ' Payment flags start True so that a rental type with no row today cannot make the overall
        ' result False.
        Dim blnDailyRentalPayment As Boolean = True
        Dim blnMonthlyRentalPayment As Boolean = True
        Dim blnWeklyRentalPayment As Boolean = True
        intRentalType = New Integer(1) {}
        Dim ConvertedVendorId As String
        ' Weekday(Now()) yields 1 to 7. When ValidateMarketDay returns zero or less for that
        ' number, no database work happens and False is returned.
        If clsGeneral.ValidateMarketDay(Weekday(Now())) <= 0 Then

            Return False
        End If
        ConvertedVendorId = clsGeneral.ValidateVendorID(VendorId.ToString())
        ' Open sits outside the Try, so a failed open propagates. Once inside the Try, the Finally
        ' closes the connection on every path, including the early Return in the Catch.
        connection.Open()
        cmdGetScalarValue.Connection = connection
        Try
            StrSql.Clear()
            StrSql.Append(" SELECT ")
            StrSql.Append(" brd_num_RentalType ")
            StrSql.Append(" FROM BoothRentaldates ")
            StrSql.Append(" WHERE brd_num_VendorId = @VendorId ")
            ' Converting both sides to DATE drops the time of day, so only rows dated today match.
            ' Deleted, absentee and vacation rows are excluded.
            StrSql.Append(" AND CONVERT(DATE, brd_dtm_RentalDate, 101) = CONVERT(DATE, GETDATE(), 101) ")
            StrSql.Append(" AND brd_num_DeletionLog = 0 ")
            StrSql.Append(" AND brd_bln_Absentee = 0 ")
            StrSql.Append(" AND brd_bln_Vacation = 0 ")
            StrSql.Append(" ORDER BY brd_txt_BoothNumber ")
            cmdGetScalarValue.CommandText = StrSql.ToString()
            cmdGetScalarValue.CommandType = CommandType.Text
            cmdGetScalarValue.Parameters.AddWithValue("@VendorId", VendorId)

            dstResult = New DataSet
            dstResult.Clear()

            adpGetScalarValue.SelectCommand = cmdGetScalarValue
            adpGetScalarValue.Fill(dstResult)
            cmdGetScalarValue.Parameters.Clear()
            If dstResult.Tables(0).Rows.Count > 0 Then
                intCount = dstResult.Tables(0).Rows.Count
                ' A VB array bound of intCount gives intCount + 1 slots. Only the first intCount
                ' are filled.
                intRentalType = New Integer(intCount) {}
                For i As Integer = 0 To intCount - 1
                    ' Type values other than 1, 2 or 3 set no flag. Repeated types set the same
                    ' flag again, so each routine runs at most once however many booths the vendor
                    ' has.
                    intRentalType(i) = Convert.ToInt32(dstResult.Tables(0).Rows(i)(0).ToString())
                    If intRentalType(i) = 1 Then
                        blnDailyRental = True
                    ElseIf intRentalType(i) = 2 Then
                        blnMonthlyRental = True
                    ElseIf intRentalType(i) = 3 Then
                        blnWeklyRental = True
                    End If
                Next
            End If

        Catch ex As Exception
            blnReturnValue = False
            Return blnReturnValue

        Finally
            connection.Close()
        End Try

        ' Each routine receives the same full payment amount. Only the monthly and weekly routines
        ' get ConvertedVendorId.
        If blnDailyRental Then
            blnDailyRentalPayment = Coliseum_CheckInVendor_Daily(VendorId, DeviceId, dblPaymentAmount, UserId)
        End If
        If blnMonthlyRental Then

            blnMonthlyRentalPayment = Coliseum_CheckInVendor_Monthly(VendorId, DeviceId, dblPaymentAmount, UserId, ConvertedVendorId)
        End If
        If blnWeklyRental Then

            blnWeklyRentalPayment = Coliseum_CheckInVendor_Weekly(VendorId, DeviceId, dblPaymentAmount, UserId, ConvertedVendorId)
        End If
        ' Example: rows of types 1 and 3 mean the daily and weekly routines run while the monthly
        ' flag stays True. The result is True only if both called routines return True.
        If blnDailyRentalPayment = True And blnMonthlyRentalPayment = True And blnWeklyRentalPayment = True Then
            blnReturnValue = True
        Else
            blnReturnValue = False
        End If
        Return blnReturnValue
    End Function

    ''' <summary>
    ''' No market-day check or rental query happens here: the weekly routine is the only possible
    ''' dispatch, and accrecID and BookingLog come back through it.
    ''' </summary>
    Public Shared Function Weltarex_CheckInVendorReserved(ByVal VendorId As String, ByVal DeviceId As String, ByVal PaymentAmount As String, ByVal UserId As String, ByVal StrSelectedBooths As String(), ByRef accrecID As Int64, ByRef BookingLog As Integer) As Boolean

        Dim blnReturnValue As Boolean = False
        Dim adpGetScalarValue As New SqlDataAdapter
        Dim cmdGetScalarValue As New SqlCommand
        Dim StrSql As New StringBuilder
        Dim dstResult As New DataSet
        Dim intRentalType(1) As Integer
        Dim dblPaymentAmount As Double
        VendorId = Convert.ToInt32(VendorId)
        dblPaymentAmount = Convert.ToDouble(PaymentAmount)
        UserId = Convert.ToInt32(UserId)
        Dim blnDailyRental As Boolean = False
        Dim blnMonthlyRental As Boolean = False
        Dim blnWeklyRental As Boolean = False
        Dim blnDailyRentalPayment As Boolean = True
        Dim blnMonthlyRentalPayment As Boolean = True
        Dim blnWeklyRentalPayment As Boolean = True
        intRentalType = New Integer(1) {}
        Dim ConvertedVendorId As String

        ConvertedVendorId = clsGeneral.ValidateVendorID(VendorId.ToString())

        blnWeklyRental = True

        ' With an empty booth array, the weekly routine is skipped and the function returns True.
        If blnWeklyRental And StrSelectedBooths.Count <> 0 Then

            blnWeklyRentalPayment = Weltarex_CheckInVendor_Weekly(VendorId, DeviceId, dblPaymentAmount, UserId, ConvertedVendorId, StrSelectedBooths, accrecID, BookingLog)

        End If

        ' The result mirrors the weekly routine's return value, or True when that routine was
        ' skipped.
        If blnWeklyRentalPayment Then
            blnReturnValue = True
        Else
            blnReturnValue = False
        End If
        Return blnReturnValue
    End Function

    ''' <summary>
    ''' Same flow as Weltarex_CheckInVendorReserved, but IsWeeklyResPayment is passed through to the
    ''' reserved-only weekly routine.
    ''' </summary>
    Public Shared Function Weltarex_CheckInVendorReservedOnly(ByVal VendorId As String, ByVal DeviceId As String, ByVal PaymentAmount As String, ByVal UserId As String, ByVal StrSelectedBooths As String(), ByRef accrecID As Int64, ByVal IsWeeklyResPayment As Boolean, ByRef BookingLog As Integer) As Boolean

        Dim blnReturnValue As Boolean = False
        Dim adpGetScalarValue As New SqlDataAdapter
        Dim cmdGetScalarValue As New SqlCommand
        Dim StrSql As New StringBuilder
        Dim dstResult As New DataSet
        Dim intRentalType(1) As Integer
        Dim dblPaymentAmount As Double
        VendorId = Convert.ToInt32(VendorId)
        dblPaymentAmount = Convert.ToDouble(PaymentAmount)
        UserId = Convert.ToInt32(UserId)
        Dim blnDailyRental As Boolean = False
        Dim blnMonthlyRental As Boolean = False
        Dim blnWeklyRental As Boolean = False
        Dim blnDailyRentalPayment As Boolean = True
        Dim blnMonthlyRentalPayment As Boolean = True
        Dim blnWeklyRentalPayment As Boolean = True
        intRentalType = New Integer(1) {}
        Dim ConvertedVendorId As String

        ConvertedVendorId = clsGeneral.ValidateVendorID(VendorId.ToString())

        blnWeklyRental = True

        ' An empty StrSelectedBooths again skips the routine and returns True. accrecID and
        ' BookingLog are left as the caller supplied them.
        If blnWeklyRental And StrSelectedBooths.Count <> 0 Then

            blnWeklyRentalPayment = Weltarex_CheckInVendor_Weekly_ResOnly(VendorId, DeviceId, dblPaymentAmount, UserId, ConvertedVendorId, StrSelectedBooths, accrecID, IsWeeklyResPayment, BookingLog)

        End If

        If blnWeklyRentalPayment Then
            blnReturnValue = True
        Else
            blnReturnValue = False
        End If
        Return blnReturnValue
    End Function
#End Region
End Class
