' Does the host's part of closing a period, and no more: a stand-in server on a database file, a
' few uncertified documents and bookings, then Execute("ClosePeriod").
' Usage: dotnet run --project example -- CLOSEDATE [DATABASEFILE]   (CLOSEDATE as yyyy-MM-dd)
Imports System.Globalization
Imports Mellaria.SAF.SAFHost
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: ClosePeriodExample CLOSEDATE [DATABASEFILE]")
            Return 2
        End If
        ' ParseExact accepts only the yyyy-MM-dd form, and any other input ends the run with an
        ' exception.
        Dim dClose = Date.ParseExact(args(0), "yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim sFile = If(args.Length > 1, args(1), "closeperiod-example.db")
        ' Deleting the file first makes each run start from an empty database, so the counts
        ' printed below cover only the rows inserted here.
        IO.File.Delete(sFile)

        Dim mServer As New SAFServer(sFile)
        Dim mConnect = mServer.Connect(1)
        ' Four documents are dated 20 and 3 days before CLOSEDATE, and 5 days before and 5 days
        ' after it; @p0 fills two rows.
        mServer.Run("INSERT INTO GDocument (RefType, DocDate, DealDate) VALUES ('DDMovement', @p0, @p0), ('PDReceiptD', @p1, @p1), ('VDVoucher', @p0, @p0), ('VDVoucher', @p2, @p2)", dClose.AddDays(-20), dClose.AddDays(-3), dClose.AddDays(5))
        ' Bookings fall 20 days and 1 day before CLOSEDATE, and on CLOSEDATE itself.
        mServer.Run("INSERT INTO BBooking (DealDate) VALUES (@p0), (@p1), (@p2)", dClose.AddDays(-20), dClose.AddDays(-1), dClose)
        ' ClosePeriod reads the DateFixed option of every subsystem.
        For Each sSystem In {"Booking", "Store", "Bank", "Purchase", "Sales", "CapitalAssets", "BookingOrder", "Wages"}
            ' Each subsystem's DateFixed is stored as an OLE Automation date number, one month
            ' before CLOSEDATE.
            mConnect.SetOption(0, "DateFixed", sSystem, dClose.AddMonths(-1).ToOADate())
        Next

        Dim mParams As New SAFParams
        mParams.ParamsValue("SAFConnect") = mConnect
        mParams.ParamsValue("SystemName") = "Booking"
        mParams.ParamsValue("CloseDate") = dClose
        mParams.ParamsValue("CallBack") = New ConsoleCallback()
        Dim oResult = SAFServFunctions.Execute("ClosePeriod", mParams)

        Console.WriteLine("ClosePeriod returned " & CStr(oResult))
        Console.WriteLine("Certified documents: " & CStr(mServer.Scalar("SELECT count(*) FROM GDocument WHERE IsCertified = 1")) & " of " & CStr(mServer.Scalar("SELECT count(*) FROM GDocument")))
        Console.WriteLine("Certified bookings: " & CStr(mServer.Scalar("SELECT count(*) FROM BBooking WHERE IsCertified = 1")) & " of " & CStr(mServer.Scalar("SELECT count(*) FROM BBooking")))
        For Each sSystem In {"Booking", "Store", "Bank", "Purchase", "Sales", "CapitalAssets", "BookingOrder", "Wages"}
            ' GetOption's default of 0 is used when the option is unset, so the printed date comes
            ' from OLE date 0.
            Console.WriteLine("DateFixed " & sSystem & ": " & Date.FromOADate(CDbl(mConnect.GetOption(0, "DateFixed", sSystem, 0))).ToString("yyyy-MM-dd"))
        Next
        mServer.Connection.Close()
        ' The exit code is 0 when ClosePeriod returns True, 1 otherwise, and 2 for missing
        ' arguments.
        Return If(CBool(oResult), 0, 1)
    End Function

End Module
