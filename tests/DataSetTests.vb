Imports Xunit
Imports atscommon

Public Class DataSetTests

    <Fact>
    Public Sub ServerDataSetKeepsRowsAndTypesThroughGetXmlAndReadXml()
        Dim source As New cServerDataSet
        ' Rows.Add fills columns in schema order; geocoorx is set by name, and Nothing leaves
        ' BACKUPTASK's third column unset.
        source.DEVICES.Rows.Add(7, "gate", 12, "127.0.0.1:8080", 8080)
        source.DEVICES(0)("geocoorx") = 1.5
        source.BACKUPTASK.Rows.Add(3, New Date(2024, 2, 29, 10, 30, 0), Nothing, "1,2")

        Dim copy As New cServerDataSet
        ' GetXml writes the data without its schema and the copy reads it into its own typed
        ' tables, so the asserts check that values and column types survive.
        copy.ReadXml(New IO.StringReader(source.GetXml))

        Assert.Equal(1, copy.DEVICES.Count)
        Assert.Equal(12, copy.DEVICES(0).devicetypeid)
        Assert.Equal("127.0.0.1:8080", copy.DEVICES(0).address)
        ' Comparing as Object checks that the value comes back as the boxed Double 1.5, not as
        ' text.
        Assert.Equal(Of Object)(1.5, copy.DEVICES(0)("geocoorx"))
        ' A field that was never set reads as "" (String) or 0, as callers expect.
        Assert.Equal("", copy.DEVICES(0).username)
        Assert.Equal(0, copy.DEVICES(0).audiodeviceid)
        Assert.Equal(New Date(2024, 2, 29, 10, 30, 0), copy.BACKUPTASK(0).taskstart)
        Assert.Equal("1,2", copy.BACKUPTASK(0).deviceids)
    End Sub

    <Fact>
    Public Sub SelectOnATableCopyReturnsTypedRowsFilteredAndSorted()
        Dim table As New cAdministratorDataSet.EVENTDEVICESDataTable
        For Each position As Integer In {2, 3, 1}
            Dim row As cAdministratorDataSet.EVENTDEVICESRow = table.NewEVENTDEVICESRow
            row.eventsourceid = If(position = 3, 9, 5)
            row.position = position
            table.AddEVENTDEVICESRow(row)
        Next

        ' Select runs on a copy and its result still casts to the typed row array; position 3 has
        ' source 9 and drops out, the rest sort by position.
        Dim rows() As cAdministratorDataSet.EVENTDEVICESRow = CType(table.Copy.Select("eventsourceid=5", "[position]"), cAdministratorDataSet.EVENTDEVICESRow())

        Assert.Equal({1, 2}, rows.Select(Function(r) r.position))
    End Sub

    <Fact>
    Public Sub AdministratorDataSetReadsTheXmlOfTheAdministrationServer()
        Dim text As String = "<cAdministratorDataSet>" &
            "<DEVICETYPES><id>4</id><typename>VCC-4</typename><brandid>4</brandid><analytics>3</analytics></DEVICETYPES>" &
            "<DEVICETYPES><id>5</id><typename>IQ04</typename><brandid>2</brandid></DEVICETYPES>" &
            "<SMTP><id>1</id><server>127.0.0.1</server><addressfrom>cam@localhost</addressfrom></SMTP>" &
            "</cAdministratorDataSet>"
        Dim data As New cAdministratorDataSet
        ' With DTD processing prohibited, ReadXml would fail on XML declaring a document type.
        Dim settings As New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Prohibit}
        Using reader As Xml.XmlReader = Xml.XmlReader.Create(New IO.StringReader(text), settings)
            data.ReadXml(reader)
        End Using

        Dim types() As cAdministratorDataSet.DEVICETYPESRow = CType(data.DEVICETYPES.Select("id=4"), cAdministratorDataSet.DEVICETYPESRow())
        Assert.Equal("VCC-4", types(0).typename)
        Assert.Equal(AnalyticFlags.crowded Or AnalyticFlags.exclusion, CType(types(0).analytics, AnalyticFlags))
        Assert.Equal(2, data.DEVICETYPES.Count)
        Assert.Equal("cam@localhost", data.SMTP(0).addressfrom)
    End Sub
End Class
