Imports System.IO
Imports Microsoft.Win32
Imports Xunit
Imports EvolutionAutofilerZALVAVIO

''' <summary>One short test a job (J1 to J15 of the design), through the add-in as the host joins it.</summary>
Public Class JobTests

    Public Const Mail As String = "From: Bob Buyer <buyer@client.example>
To: me@acme.example
Subject: Order query
Date: Tue, 01 Dec 2026 10:00:00 +0000"

    <Fact>
    Public Sub J04_IncomingMailIsFiledAgainstTheOneMatchingAccount()
        Ui.Run(Sub(h)
                   h.Sql("Acme", "INSERT INTO LocalSalesNames (fldLOReference, fldAutofileInhibit, fldRooteMail) VALUES ('ACME01', 'Y', 'buyer@client.example')")
                   h.Start()
                   Dim file = h.Drop("Inbox", "m1.eml", Mail)
                   Harness.Pump(Function() Harness.Header(file, "X-Mileage") IsNot Nothing)
                   Assert.Equal("Filed ACME01 :", Harness.Header(file, "X-BillingInformation"))
                   Assert.Equal("Filed ACME01:", Harness.Header(file, "X-Mileage"))
                   Dim row = h.Query("Acme", "SELECT fldReccType, fldReccID, fldInOut, fldComment, fldContact, fldReccDate, fldFilePath, fldOriginatingFile, fldReference FROM Details").Single()
                   Assert.Equal({"ORG", "1", "IN", "Order query", "buyer@client.example"}, row.Take(5).Select(Function(v) CStr(v)).ToArray())
                   Assert.Equal(CStr(row(8)), CStr(row(7)))
                   Assert.True(IO.File.Exists(CStr(row(6)).Replace("\", "/")))
                   Assert.Equal("1", CStr(h.Query("Acme", "SELECT fldLastAttNo FROM ATTACHNOS WHERE fldReccType = 'ORG' AND fldReccID = 1").Single()(0)))
                   Assert.Contains("New eMail Received - Order query", h.Log())
               End Sub)
    End Sub

End Class
