''' <summary>
''' These tests exercise the typed dbDataSet and its osoba table. Each test builds a fresh set,
''' mostly through TwoPeople, so no state is shared between tests. People turns a table into "ID
''' name" strings so that a whole table can be compared in one assertion. The cases cover adding,
''' finding, removing and nulling rows, typed row events, XML and schema round trips, formatter
''' copies and clones. Generated IDs are expected to start at -1 and step down by one for each added
''' row.
''' </summary>
Public Class dbDataSetTests

    Private Shared Function TwoPeople() As dbDataSet
        Dim ds As New dbDataSet()
        ds.osoba.AddosobaRow("Ana")
        ds.osoba.AddosobaRow("Marko Horvat")
        Return ds
    End Function

    Private Shared Function People(table As dbDataSet.osobaDataTable) As String()
        ' Each row becomes its ID, a space and its ime, in table order; for example, the first
        ' TwoPeople row gives "-1 Ana".
        Return table.Select(Function(r As dbDataSet.osobaRow) $"{r.ID} {r.ime}").ToArray()
    End Function

    Private Shared Function CopyByFormatter(value As Object) As Object
        Dim formatter As New BinaryFormatter()
        Using stream As New MemoryStream()
            formatter.Serialize(stream, value)
            ' The position is rewound so that Deserialize reads from the first serialized byte
            ' rather than from the end of the stream.
            stream.Position = 0
            Return formatter.Deserialize(stream)
        End Using
    End Function

    <Fact>
    Public Sub AddsAndReadsPeople()
        Dim table = TwoPeople().osoba
        Dim row = table.NewosobaRow()
        row.ime = "Ivo"
        ' NewosobaRow only creates a detached row, so the count reaches 3 and Ivo gets ID -3 only
        ' once AddosobaRow attaches it.
        table.AddosobaRow(row)
        Assert.Equal(3, table.Count)
        Assert.Equal({"-1 Ana", "-2 Marko Horvat", "-3 Ivo"}, People(table))
        Assert.Equal("Marko Horvat", table(1).ime)

        ' A 256-character name is expected to be rejected with ArgumentException, and no row is
        ' added.
        Assert.Throws(Of ArgumentException)(Sub() table.AddosobaRow(New String("x"c, 256)))
        Dim twin = table.NewosobaRow()
        ' Setting ID to -1 repeats Ana's key, so the add must fail with ConstraintException and
        ' the count stays at 3.
        twin.ID = -1
        Assert.Throws(Of ConstraintException)(Sub() table.AddosobaRow(twin))
        Assert.Equal(3, table.Count)
    End Sub

    <Fact>
    Public Sub FindsByID()
        Dim table = TwoPeople().osoba
        Assert.Equal("Marko Horvat", table.FindByID(-2).ime)
        ' FindByID returns Nothing instead of throwing when no row has the key.
        Assert.Null(table.FindByID(7))
    End Sub

    <Fact>
    Public Sub RemovesAPerson()
        Dim table = TwoPeople().osoba
        table.RemoveosobaRow(table.FindByID(-1))
        Assert.Null(table.FindByID(-1))
        Assert.Equal({"-2 Marko Horvat"}, People(table))
    End Sub

    <Fact>
    Public Sub BlankNameIsNullAndThrowsOnRead()
        Dim row = TwoPeople().osoba(0)
        Assert.False(row.IsimeNull())
        row.SetimeNull()
        Assert.True(row.IsimeNull())
        ' After SetimeNull, the typed getter throws StrongTypingException, and its message names
        ' the column, so callers should check IsimeNull before reading.
        Dim e = Assert.Throws(Of StrongTypingException)(Function() row.ime)
        Assert.Contains("'ime'", e.Message)
    End Sub

    <Fact>
    Public Sub RaisesTypedRowEvents()
        Dim table = New dbDataSet().osoba
        Dim row = table.NewosobaRow()
        Dim seen As New List(Of String)
        ' Each handler records the action and whether e.Row is the same row instance, so the
        ' assertion checks both event order and row identity.
        AddHandler table.osobaRowChanging, Sub(s, e) seen.Add($"Changing {e.Action} {e.Row Is row}")
        AddHandler table.osobaRowChanged, Sub(s, e) seen.Add($"Changed {e.Action} {e.Row Is row}")
        AddHandler table.osobaRowDeleting, Sub(s, e) seen.Add($"Deleting {e.Action} {e.Row Is row}")
        AddHandler table.osobaRowDeleted, Sub(s, e) seen.Add($"Deleted {e.Action} {e.Row Is row}")
        row.ime = "Ana"
        table.AddosobaRow(row)
        table.RemoveosobaRow(row)
        ' Setting ime on the detached row is expected to raise no event; Changing comes before
        ' Changed on add, and Deleting comes before Deleted on remove.
        Assert.Equal({"Changing Add True", "Changed Add True", "Deleting Delete True", "Deleted Delete True"}, seen)
    End Sub

    <Fact>
    Public Sub SavesAndLoadsXml()
        Dim ds = TwoPeople()
        Dim stream As New MemoryStream()
        ' WriteSchema embeds the schema next to the data, and the stream is rewound so ReadXml
        ' starts at the beginning.
        ds.WriteXml(stream, XmlWriteMode.WriteSchema)
        stream.Position = 0
        Dim loaded As New dbDataSet()
        loaded.ReadXml(stream)
        Assert.Equal(People(ds.osoba), People(loaded.osoba))

        Dim serializer As New XmlSerializer(GetType(dbDataSet))
        Dim text As New StringWriter()
        serializer.Serialize(text, ds)
        Dim back = CType(serializer.Deserialize(New StringReader(text.ToString())), dbDataSet)
        Assert.Equal(People(ds.osoba), People(back.osoba))

        Dim schemas As New XmlSchemaSet()
        dbDataSet.GetTypedDataSetSchema(schemas)
        ' A second call must not add a duplicate schema to the set.
        dbDataSet.GetTypedDataSetSchema(schemas)
        Assert.Equal(1, schemas.Count)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub CopiesTheSetByFormatter(mode As SchemaSerializationMode)
        Dim ds = TwoPeople()
        ds.SchemaSerializationMode = mode
        Dim copy = CType(CopyByFormatter(ds), dbDataSet)
        Assert.Equal(People(ds.osoba), People(copy.osoba))
    End Sub

    <Fact>
    Public Sub CopiesALoneTableByFormatter()
        Dim table As New dbDataSet.osobaDataTable()
        table.AddosobaRow("Ana")
        Dim copy = CType(CopyByFormatter(table), dbDataSet.osobaDataTable)
        Assert.Equal({"-1 Ana"}, People(copy))
    End Sub

    <Fact>
    Public Sub ClonesSchemaWithoutRows()
        Dim ds = TwoPeople()
        Dim setClone = CType(ds.Clone(), dbDataSet)
        ' The clone's typed property must return the same table its Tables collection holds, with
        ' no rows copied.
        Assert.Same(setClone.Tables("osoba"), setClone.osoba)
        Assert.Equal(0, setClone.osoba.Count)
        Assert.Equal("Ivo", setClone.osoba.AddosobaRow("Ivo").ime)
        Dim tableClone = CType(ds.osoba.Clone(), dbDataSet.osobaDataTable)
        Assert.Equal(0, tableClone.Count)
        Assert.Equal("Ivo", tableClone.AddosobaRow("Ivo").ime)
        ds.Tables.Remove("osoba")
        ' Once the table is removed from Tables, the typed osoba property is expected to return
        ' Nothing.
        Assert.Null(ds.osoba)
    End Sub
End Class
