' Reads a settings file of thirteen lines kept beside the executable. When a symbol to fetch is
' set, it downloads a CSV quote for that symbol from a regional host chosen by market code and
' saves it to quote.sm with a timestamp. Only the symbol and market lines steer the download; the
' other lines are read to step past them in order. After quote.sm is written, dummy.sm gets DONE
' as a completion marker, and any failure during the download writes its message to error.sm
' instead.
Option Strict On
Option Explicit On 
Imports System
Imports System.Net
Imports System.IO
Module Module1

    Sub Main()
        Dim dynamicSymbol As String = ""
        Dim dynamicMarket As String = ""
        Dim Fullname As String = ""
        Dim Market As String = ""
        Dim CurrentPrice As Double = 0
        Dim RiskUnit As String = ""
        Dim QuantityBought As String = ""
        Dim PricePaid As String = ""
        Dim TimeTogether As String = ""
        Dim CommissionFees As String = ""
        Dim DollarsCurrency As String = ""
        Dim Expiration As String = ""
        Dim Lines As String = ""
        Dim CallPut As String = ""
        Dim StrikePrice As String = ""

        Dim aspdir As String = ""

        ' Every file path is built from the folder holding the running assembly, so the files must
        ' sit beside the executable.
        aspdir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Try
            ' The line order is fixed: the symbol and market are lines eleven and twelve, so a
            ' file missing an earlier line shifts them.
            Dim SymbolReader As New StreamReader(aspdir + "\symbols.sm")
            Fullname = SymbolReader.ReadLine()
            RiskUnit = SymbolReader.ReadLine()
            QuantityBought = SymbolReader.ReadLine()
            TimeTogether = SymbolReader.ReadLine()
            PricePaid = SymbolReader.ReadLine()

            Market = SymbolReader.ReadLine()
            CallPut = SymbolReader.ReadLine()
            Expiration = SymbolReader.ReadLine()
            StrikePrice = SymbolReader.ReadLine()
            Lines = SymbolReader.ReadLine()

            dynamicSymbol = SymbolReader.ReadLine()
            dynamicMarket = SymbolReader.ReadLine()
            ' The price line is a number such as "12.5", with a dot before any fraction. A
            ' missing line gives 0.
            CurrentPrice = Convert.ToDouble(SymbolReader.ReadLine(), Globalization.CultureInfo.InvariantCulture)
            SymbolReader.Close()
        Catch ex As IOException
            MsgBox(ex.Message + ". Please exit Pocket Stock Monitor and soft-reset the Pocket PC.", MsgBoxStyle.Information, "File Error...")
        End Try
        Try
            ' An empty symbol line means there is nothing to fetch and no output files are
            ' written.
            If (dynamicSymbol <> "") Then
                Dim url As String
                Dim objReq As System.Net.HttpWebRequest
                ' Market codes are compared exactly. Any other code leaves objReq unset, so
                ' GetResponse throws and the message goes to error.sm.
                If dynamicMarket = "USA" Then
                    url = "http://finance.yahoo.com/d/quotes.csv?s=" + dynamicSymbol + "&f=nl1hgbapvc1kjres&e=.csv"
                    objReq = CType(WebRequest.Create(url), HttpWebRequest)
                ElseIf dynamicMarket = "UK" Then
                    url = "http://uk.finance.yahoo.com/d/quotes.csv?s=" + dynamicSymbol + "&f=nl1hgbapvc1kjres&e=.csv"
                    objReq = CType(WebRequest.Create(url), HttpWebRequest)
                ElseIf dynamicMarket = "TW" Then
                    url = "http://sg.finance.yahoo.com/d/quotes.csv?s=" + dynamicSymbol + "&f=nl1hgbapvc1kjres&e=.csv"
                    objReq = CType(WebRequest.Create(url), HttpWebRequest)
                ElseIf dynamicMarket = "ES" Then
                    url = "http://es.finance.yahoo.com/d/quotes.csv?s=" + dynamicSymbol + "&f=nl1hgbapvc1kjres&e=.csv"
                    objReq = CType(WebRequest.Create(url), HttpWebRequest)
                ElseIf dynamicMarket = "DE" Then
                    url = "http://de.finance.yahoo.com/d/quotes.csv?s=" + dynamicSymbol + "&f=nl1hgbapvc1kjres&e=.csv"
                    objReq = CType(WebRequest.Create(url), HttpWebRequest)
                ElseIf dynamicMarket = "AU" Then
                    url = "http://au.finance.yahoo.com/d/quotes.csv?s=" + dynamicSymbol + "&f=nl1hgbapvc1kjres&e=.csv"
                    objReq = CType(WebRequest.Create(url), HttpWebRequest)
                End If
                Dim acRes As WebResponse
                acRes = objReq.GetResponse()
                Dim PostStream As Stream = acRes.GetResponseStream()
                Dim perSr As StreamReader = New StreamReader(PostStream)
                Dim perSw As StreamWriter
                perSw = New StreamWriter(aspdir + "\quote.sm")
                ' The first line of quote.sm is the local time of the fetch, ahead of the response
                ' text.
                perSw.WriteLine(Date.Now())
                Dim line As String
                ' Each line is written before the test, so the empty line that stops the loop is
                ' copied too. At the end of the response ReadLine gives Nothing, which Visual
                ' Basic compares equal to "", so the loop also stops there.
                Do
                    line = perSr.ReadLine
                    perSw.WriteLine(line)
                Loop While line <> ""
                perSw.Close()
                ' dummy.sm is written only after quote.sm is closed, so its presence signals a
                ' finished quote file.
                Dim dummy As StreamWriter
                dummy = New StreamWriter(aspdir + "\dummy.sm")
                dummy.WriteLine("DONE")
                dummy.Close()
                acRes.Close()
            End If
        Catch e As Exception
            ' error.sm is overwritten each time, so it holds only the latest message.
            Dim oWrite As StreamWriter = New StreamWriter(aspdir + "\error.sm")
            oWrite.WriteLine(e.Message)
            oWrite.Close()
        End Try
    End Sub
End Module
