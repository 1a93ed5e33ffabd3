' Turns records and amounts into text for output. GetDXCode builds an object's reporting code from
' fields chosen by its display-name attribute. VerbalSum spells a money amount in words in
' English, Latvian, Lithuanian or Estonian (the default), followed by currency unit names. It
' splits the rounded absolute amount into billions, millions, thousands and a remainder below
' 1000, and hands each group with a scale word to BigIntegerAsText, which asks IntegerAsText for
' each digit word. Option Compare Text makes every string equality and Like test here
' case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFTypeLibNET.ISAFObjectAttributeEnum
Imports Mellaria.SAF.VB6Helper.VB6Helper

Partial Public Module SAFServFunctions


    'Gets the Reporting Code of an Object, optionally accepts the GUID of an object passed as a string
    Public Function GetDXCode(ByRef tmpObj As SAFTypeLibNET.ISAFObject, Optional ByVal GUIDStr As String = "") As String

        Dim prdct As String = ""
        Dim ObjTyp As String = ""

        ' Any error jumps to the label at the end, so the function returns whatever GetDXCode held
        ' when the error struck, which is Nothing if no case had assigned it yet.
        On Error GoTo Err_Handler
        With tmpObj
            ObjTyp = CStr(.Attributes(AttrDispName)).ToUpper()
            Select Case ObjTyp
                Case "GRBANKACCOUNT"
                    ' The field to read is itself named by SAFConnect.GetOption, looked up under
                    ' "DXCode" and this object's display name with "Name" as a further argument;
                    ' the other GetOption calls differ only in that argument.
                    GetDXCode = .Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(AttrDispName), "Name", False))
                Case "GRCOMPCONTPERSON"
                    If GUIDStr <> "" Then
                        ' A supplied GUID string wins. Mid drops its first and last character, so
                        ' "{AB12}" gives "AB12"; a one-character string makes Mid fail and lands
                        ' in the handler.
                        GetDXCode = Mid(GUIDStr, 2, Len(GUIDStr) - 2)
                    Else
                        ' A non-zero IDGRCompany links the person to a company, so the code is the
                        ' company's DXCode followed by the surname; otherwise it is surname then
                        ' first name, with no separator.
                        If CInt(.Field("IDGRCompany")) <> 0 Then
                            GetDXCode = CStr(.Field("GRCompany.DXCode")) & CStr(.Field("SurName"))
                        Else
                            GetDXCode = CStr(.Field("SurName")) & CStr(.Field("FirstName"))
                        End If
                    End If
                Case "DRSTOCKRESERVE"
                    If GUIDStr <> "" Then
                        GetDXCode = Mid(GUIDStr, 2, Len(GUIDStr) - 2)
                    Else
                        ' With an article linked, its DXCode prefixes the value of the field
                        ' GetOption names for "SerialNo"; without one, that field alone is used.
                        If CInt(.Field("IDGRArticle")) <> 0 Then
                            prdct = .Field("GRArticle.DXCode")
                            GetDXCode = prdct & CStr(.Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(AttrDispName), "SerialNo", False)))
                        Else
                            GetDXCode = .Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(AttrDispName), "SerialNo", False))
                        End If
                    End If
                Case "GRREPORT", "SAFFORMS"
                    ' SAFIndex values starting with "SAF" after trimming, in any letter case, are
                    ' returned untrimmed; other reports and forms fall back to the field GetOption
                    ' names for "Code".
                    If Left(Trim(.Field("SAFIndex")), 3) = "SAF" Then
                        GetDXCode = .Field("SAFIndex")
                    Else
                        GetDXCode = .Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(AttrDispName), "Code", False))
                    End If
                Case Else
                    GetDXCode = .Field(.SAFConnect.GetOption(0, "DXCode", .Attributes(AttrDispName), "Code", False))
            End Select
        End With

' Normal flow also falls through this label, which only ends the function.
Err_Handler:
    End Function
    'Converts any valid number to a its written numeric value followed by the currency ISO code which must be passed as parameter
    Public Function VerbalSum(ByVal vToConvert As Object, ByVal ConvLang As String, ByVal CurCode As String, Optional bUpperCase As Boolean = True, Optional sOtherDollar As String = "", Optional sOtherCent As String = "") As String

        Dim iMillions As Integer
        Dim iThousands As Integer
        ' dTot holds the rounded amount and later its absolute value; dMil is reused for each
        ' group count, then the remainder below 1000, then the cents.
        Dim dTot As Decimal
        Dim dMil As Decimal
        Dim rSum As String = ""
        ' dBillions stays 0 unless the amount reaches a billion, which the later subtractions rely
        ' on.
        Dim dBillions As Decimal
        Dim bMinus As Boolean
        Dim kr As String
        Dim cent As String
        Dim krPlural As String
        Dim centPlural As String
        Dim centNum As String = ""


        ' Any error, such as a value CDec cannot convert, returns an empty string.
        On Error GoTo Err_Handler
        iMillions = 0
        iThousands = 0
        'Calculate the integer portion, round to 2 decimals

        dTot = Round(CDec(vToConvert), 2)
        kr = ""
        cent = ""
        krPlural = ""
        centPlural = ""


        ' Unit names: any ConvLang containing "ENG" takes English names, one matching *L?T* such
        ' as LAT or LIT takes the ISO code, and the rest take Estonian names. Later word choices
        ' test ConvLang = "ENG" exactly, so "English" gets English units but Estonian number
        ' words.
        If InStr(1, UCase(ConvLang), "ENG", CompareMethod.Text) <> 0 Then
            If CurCode = "EEK" Then
                cent = "cent"
                kr = "kroon"
                centPlural = "cents"
                krPlural = "kroons"
            ElseIf CurCode = "USD" Then
                cent = "cent"
                kr = "dollar"
                centPlural = "cents"
                krPlural = "dollars"
            ElseIf CurCode = "FIM" Or CurCode = "DEM" Then
                cent = "penny"
                kr = "mark"
                centPlural = "pennies"
                krPlural = "marks"
            ElseIf CurCode = "LVL" Then
                cent = "santim"
                kr = "lat"
                centPlural = "santims"
                krPlural = "lats"
            ElseIf CurCode = "LTL" Then
                cent = "cent"
                kr = "lit"
                centPlural = "cents"
                krPlural = "lits"
            ElseIf CurCode = "EUR" Then
                cent = "cent"
                kr = "euro"
                centPlural = "cents"
                krPlural = "euros"
            Else
                kr = CurCode 'default to ISO code if the currency is unknown
                krPlural = CurCode
            End If

        ElseIf UCase(ConvLang) Like "*L?T*" Then
            ' Cent words stay empty here, so the result ends with the two cent digits and a bare
            ' space.
            kr = CurCode 'default to ISO code if the currency is unknown
            krPlural = CurCode

        Else 'Default to estonian language
            If CurCode = "EEK" Then
                cent = "sent"
                kr = "kroon"
                centPlural = "senti"
                krPlural = "krooni"
            ElseIf CurCode = "USD" Then
                cent = "sent"
                kr = "dollar"
                centPlural = "senti"
                krPlural = "dollarit"
            ElseIf CurCode = "FIM" Or CurCode = "DEM" Then
                cent = "penn"
                kr = "mark"
                centPlural = "penni"
                krPlural = "marka"
            ElseIf CurCode = "LVL" Then
                cent = "santiim"
                kr = "latt"
                centPlural = "santiimi"
                krPlural = "latti"
            ElseIf CurCode = "LTL" Then
                cent = "sent"
                kr = "litt"
                centPlural = "senti"
                krPlural = "litti"
            ElseIf CurCode = "EUR" Then
                cent = "sent"
                kr = "euro"
                centPlural = "senti"
                krPlural = "eurot"
            Else
                kr = CurCode 'default to ISO code if the currency is unknown
                krPlural = CurCode
            End If
        End If

        ' The sign is set aside and words are built from the absolute value; the prefix is added
        ' at the end.
        bMinus = dTot < 0
        dTot = Math.Abs(dTot)

        ' After rounding to two decimals this means at least 1; smaller amounts get "null " in
        ' every language and only the cents are written.
        If dTot > 0.99 Then

            'Calculate by 1 000 million (the thousand millions - miljardid - milijardai - milijonigs -miljardiaa - Billions)
            dMil = Int(dTot / 1000000000)
            ' The scale word is singular only for exactly one, so 1 billion uses "billion " and 2
            ' billion uses "billions ".
            If dMil > 0 Then
                dBillions = dMil

                If ConvLang = "ENG" Then
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(dBillions, "billion ", ConvLang), BigIntegerAsText(dBillions, "billions ", ConvLang))
                ElseIf ConvLang = "LAT" Then
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(dBillions, "miljards ", ConvLang), BigIntegerAsText(dBillions, "miljardi ", ConvLang))
                ElseIf ConvLang = "LIT" Then
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(dBillions, "milijardas ", ConvLang), BigIntegerAsText(dBillions, "milijardai ", ConvLang))
                Else
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(dBillions, "miljard ", ConvLang), BigIntegerAsText(dBillions, "miljardit ", ConvLang))
                End If

            End If

            'Calculate by 1 000 000 (the millions - miljonid - milijonas - miljona - milions - Millions)
            dMil = Int((dTot - (dBillions * 1000000000)) / 1000000)
            If dMil > 0 Then
                ' iMillions and iThousands are Integer; Option Strict Off lets the Decimal counts
                ' convert implicitly, and each is 0 to 999 here.
                iMillions = dMil

                If ConvLang = "ENG" Then
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(iMillions, "million ", ConvLang), BigIntegerAsText(iMillions, "millions ", ConvLang))
                ElseIf ConvLang = "LAT" Then
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(iMillions, "miljons ", ConvLang), BigIntegerAsText(iMillions, "miljoni ", ConvLang))
                ElseIf ConvLang = "LIT" Then
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(iMillions, "milijonas ", ConvLang), BigIntegerAsText(iMillions, "milijonai ", ConvLang))
                Else
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(iMillions, "miljon ", ConvLang), BigIntegerAsText(iMillions, "miljonit ", ConvLang))
                End If
            End If

            'Calculate by 1 000 (the thousands)
            dMil = Int((dTot - ((dBillions * 1000000000) + (iMillions * 1000000))) / 1000)
            If dMil > 0 Then

                iThousands = dMil

                If ConvLang = "ENG" Then
                    ' English and Estonian use the same word for one and for many thousands.
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(iThousands, "thousand ", ConvLang), BigIntegerAsText(iThousands, "thousand ", ConvLang))
                ElseIf ConvLang = "LAT" Then
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(iThousands, "tūkstotis ", ConvLang), BigIntegerAsText(iThousands, "tūkstoši ", ConvLang))
                ElseIf ConvLang = "LIT" Then
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(iThousands, "tūkstantis ", ConvLang), BigIntegerAsText(iThousands, "tūkstančiai ", ConvLang))
                Else
                    rSum = rSum & If(dMil = 1, BigIntegerAsText(iThousands, "tuhat ", ConvLang), BigIntegerAsText(iThousands, "tuhat ", ConvLang))
                End If
            End If

            'Calculate the leftovers (in integers)
            dMil = Int(dTot - (dBillions * 1000000000 + iMillions * 1000000 + iThousands * 1000))
            ' The remainder is 0 to 999; when it is 0, BigIntegerAsText adds nothing, so 2000 ends
            ' at the thousands words.
            rSum = rSum & BigIntegerAsText(dMil, "", ConvLang)
        Else 'If amount is less than 1 then print zero
            ' dMil is still 0 on this path, which the cents formula below depends on.
            rSum = rSum & "null "
        End If

        'Calculate the hundredths of the remainder as (portion - int(portion/ 1)*1)*100
        dMil = (dTot - (dBillions * 1000000000 + iMillions * 1000000 + iThousands * 1000) - dMil) * 100

        ' Cents are the amount minus all whole parts, times 100. For 1234.56 the thousands count
        ' is 1 and the remainder 234, so (1234.56 - 1000 - 234) * 100 = 56. Below 1 the remainder
        ' is 0, so 0.45 gives 45.
        If dMil > 9 Then
            centNum = Vb6Format(dMil, "0")
        Else
            ' Single-digit cents get a leading zero, so centNum always has two digits: 5 becomes
            ' "05" and 0 becomes "00".
            centNum = "0" & Vb6Format(dMil, "0")
        End If

        If ConvLang = "ENG" Then

            ' Capitalisation changes only the first character of the number words, before the sign
            ' prefix is added. Units are singular only when the whole part is exactly 1, and cents
            ' only when centNum is "01". Number words end in a space, so the unit name follows
            ' directly.
            rSum = If(bMinus, "minus ", "") & If(bUpperCase, UCase(Left(rSum, 1)) & Mid(rSum, 2), rSum) & If(Int(dTot) = 1, kr, krPlural) & " and " & centNum & If(CDbl(centNum) = 1, " " & cent, " " & centPlural)
        ElseIf ConvLang = "LAT" Then
            rSum = If(bMinus, "- ", "") & If(bUpperCase, UCase(Left(rSum, 1)) & Mid(rSum, 2), rSum) & If(Int(dTot) = 1, kr, krPlural) & " un " & centNum & If(CDbl(centNum) = 1, " " & cent, " " & centPlural)
            ' Latvian and Lithuanian results pass through ChrWConv with their language code as the
            ' last step.
            rSum = ChrWConv(rSum, "LAT")
        ElseIf ConvLang = "LIT" Then
            rSum = If(bMinus, "- ", "") & If(bUpperCase, UCase(Left(rSum, 1)) & Mid(rSum, 2), rSum) & If(Int(dTot) = 1, kr, krPlural) & " ir " & centNum & If(CDbl(centNum) = 1, " " & cent, " " & centPlural)
            rSum = ChrWConv(rSum, "LIT")

        Else
            ' Estonian wording applies to every ConvLang other than exactly ENG, LAT or LIT,
            ' including an empty one.
            rSum = If(bMinus, "miinus ", "") & If(bUpperCase, UCase(Left(rSum, 1)) & Mid(rSum, 2), rSum) & If(Int(dTot) = 1, kr, krPlural) & " ja " & centNum & If(CDbl(centNum) = 1, " " & cent, " " & centPlural)
        End If

        VerbalSum = rSum
        ' Leaving here keeps normal flow out of the handler, which would blank the result.
        Exit Function

Err_Handler:
        VerbalSum = ""

    End Function

    ''' <summary>
    ''' Spells a group as hundreds, tens and units, each from IntegerAsText with a suffix, then
    ''' appends sText. For 342, it passes 3 with " hundred ", 4 with "ty " and 2 with " ".
    ''' </summary>
    Private Function BigIntegerAsText(ByVal iCntr As Decimal, ByVal sText As String, Optional ByVal ConvLang As String = "") As String

        Dim Tmp As String
        Dim Digit As Decimal
        Dim Hundreds As Decimal

        BigIntegerAsText = ""
        Hundreds = 0
        Tmp = ""

        ' Counts above 999 are formatted as digits by Vb6Format instead of spelled; from VerbalSum
        ' only the billions count can reach this.
        If iCntr > 999 Then
            BigIntegerAsText = Vb6Format(iCntr, "0 ") & sText
            Exit Function
        End If

        'calculate three digit part (hundreds)
        Digit = Int(iCntr / 100)

        If Digit > 0 Then
            ' Hundreds keeps the hundreds digit so the tens and units come from what remains; it
            ' stays 0 below 100.
            Hundreds = Digit
            If ConvLang = "ENG" Then
                Tmp = Tmp & IntegerAsText(Digit, " hundred ", ConvLang)
            ElseIf ConvLang = "LAT" Then
                Tmp = Tmp & IntegerAsText(Digit, " simti ", ConvLang)
            ElseIf ConvLang = "LIT" Then
                Tmp = Tmp & IntegerAsText(Digit, " šimtai ", ConvLang)
            Else
                ' The Estonian suffix has no leading space, so the digit word and "sada" join as
                ' one word; the other suffixes start with a space.
                Tmp = Tmp & IntegerAsText(Digit, "sada ", ConvLang)
            End If

        End If

        'calculate thens digit part (tens)
        Digit = Int((iCntr - (Hundreds * 100)) / 10)

        ' A tens digit of 2 to 9 takes the tens suffix and is followed by the units, 1 starts a
        ' teen, and 0 leaves only the units.
        If Digit > 1 Then

            If ConvLang = "ENG" Then
                Tmp = Tmp & IntegerAsText(Digit, "ty ", ConvLang)
            ElseIf ConvLang = "LAT" Then
                Tmp = Tmp & IntegerAsText(Digit, "desmit ", ConvLang)
            ElseIf ConvLang = "LIT" Then
                Tmp = Tmp & IntegerAsText(Digit, "dešimt ", ConvLang)
            Else
                Tmp = Tmp & IntegerAsText(Digit, "kümmend ", ConvLang)
            End If

            'calculate last (right-most) digit
            Digit = (iCntr - (Hundreds * 100)) - (Digit * 10)
            If Digit > 0 Then Tmp = Tmp & IntegerAsText(Digit, " ", ConvLang)

        Else

            If Digit > 0 Then 'generate a "teens" number

                ' For 11 to 19 the units digit takes the teen suffix, so 14 passes 4 with "teen ".
                Digit = (iCntr - (Hundreds * 100)) - (Digit * 10)

                If Digit > 0 Then

                    If ConvLang = "ENG" Then
                        Tmp = Tmp & IntegerAsText(Digit, "teen ", ConvLang)
                    ElseIf ConvLang = "LAT" Then
                        Tmp = Tmp & IntegerAsText(Digit, "padsmit ", ConvLang)
                    ElseIf ConvLang = "LIT" Then
                        Tmp = Tmp & IntegerAsText(Digit, "olika ", ConvLang)
                    Else
                        Tmp = Tmp & IntegerAsText(Digit, "teist ", ConvLang)
                    End If

                Else
                    ' Exactly 10 leaves Digit at 0 here, so IntegerAsText receives 0 with " " and
                    ' decides the word.
                    Tmp = Tmp & IntegerAsText(Digit, " ", ConvLang)
                End If

            Else

                Digit = (iCntr - (Hundreds * 100)) - (Digit * 10)
                If Digit > 0 Then Tmp = Tmp & IntegerAsText(Digit, " ", ConvLang)

            End If
        End If
        ' sText is appended even when Tmp is empty; VerbalSum passes a scale word only when its
        ' count is above 0.
        BigIntegerAsText = Tmp & sText

    End Function

End Module
