Public Class ReferenceDataTests

    <Fact>
    Public Sub InstrumentsJobStoresOneInstrumentPerCode()
        Using h As New JobHarness()
            h.Sql.RunSql("Src", "CREATE TABLE tblCode (CodeType NVARCHAR(20), TCode NVARCHAR(20), Description NVARCHAR(100))
                INSERT INTO tblCode VALUES ('INSTR', 'WD', 'Warranty  Deed')
                INSERT INTO tblCode VALUES ('INSTR', 'MTG', 'Mortgage')
                INSERT INTO tblCode VALUES ('PAY', 'CA', 'Cash')")
            Dim log As String = h.Run("Instruments")
            Dim rows = h.Dest("SELECT Code, Name FROM Instruments ORDER BY Code")
            Assert.Contains("Instruments: finished", log)
            Assert.Equal({"MTG", "WD"}, rows.Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString()))
            Assert.Equal({"Mortgage", "Warranty Deed"}, rows.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString()))
        End Using
    End Sub

End Class
