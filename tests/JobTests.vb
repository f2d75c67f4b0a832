''' <summary>
''' Checks how AvaloqDokumentWerte loads, looks up, clears and round-trips its values, and checks
''' two Form1 helpers and that the program keeps running after start. Most tests build their data
''' through LoadSample, which writes an action XML file to a temporary path and passes it to init,
''' so each test gets a fresh object. The serialization test relies on SerializeObject and
''' DeSerializeObject sharing one fixed stream file: the first writes it and the second reads it
''' back into the form's private avqwerte field.
''' </summary>
Public Class JobTests

    ' Writes an action file as the program reads it and loads it through init.
    Private Shared Function LoadSample() As AvaloqDokumentWerte
        ' GetTempFileName creates an empty file, which Save then overwrites with the action XML.
        Dim path As String = IO.Path.GetTempFileName()
        Dim action = <action>
                         <partnernr>4711</partnernr><personnr>12</personnr><fanummer3>F3</fanummer3>
                         <ordernr>O9</ordernr><dokumenttypnr>DT7</dokumenttypnr><direkteerstellung>J</direkteerstellung>
                         <dokumentpaket>P1</dokumentpaket><postzustellung>A</postzustellung><uslinks>L</uslinks>
                         <usrechts>R</usrechts><zustaendig>Z</zustaendig><verantwortlich>V</verantwortlich>
                         <dokumentdatum>2026-12-16</dokumentdatum><bc>B</bc><statuswechsel>S</statuswechsel>
                         <dokumentid>edk42</dokumentid>
                         <dokwerte>
                             <parameter><name>Anrede</name><value>Herr</value></parameter>
                             <parameter><name>Ort</name><value>Bern</value></parameter>
                             <parameter><name>AVQ_AUTH_EXTL_REF_x</name><value>r0</value></parameter>
                             <parameter><name>AVQ_AUTH_EXTL_REF1_y</name><value>r1</value></parameter>
                             <parameter><name>AVQ_AUTH_EXTL_REF2_y</name><value>r2</value></parameter>
                         </dokwerte>
                     </action>
        action.Save(path)
        Dim werte As New AvaloqDokumentWerte
        werte.init(New FileInfo(path))
        ' The file is deleted right after init, so the values must already have been read into the
        ' object by then.
        File.Delete(path)
        Return werte
    End Function

    <Fact>
    Sub StartKeepsTheMainFormRunning()
        ' The built program assembly is run under mono, and UseShellExecute is off so the process
        ' is started directly.
        Dim app As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(Form1).Assembly.Location & """") With {.UseShellExecute = False})
        Try
            ' WaitForExit returns False when the process is still running after 5000 ms, which is
            ' the pass case here.
            Assert.False(app.WaitForExit(5000))
        Finally
            ' The process is killed in Finally so a passing run does not leave the window open.
            If Not app.HasExited Then app.Kill()
        End Try
    End Sub

    <Fact>
    Sub SerializeObjectWritesTheStreamThatDeSerializeObjectReadsBack()
        Dim werte As AvaloqDokumentWerte = LoadSample()
        Using form As New Form1
            Dim bytes As Byte() = form.SerializeObject(werte)
            ' A plain BinaryFormatter reads the returned bytes, which shows they form a complete
            ' stream without the form's own reader.
            Dim copy As AvaloqDokumentWerte = New BinaryFormatter().Deserialize(New MemoryStream(bytes))
            Assert.Equal("edk42", copy.Dokumentid)
            Assert.Equal("Bern", copy.getAvaloqDokumentWertByName("Ort").Value)
            ' Three rows are expected, one for each AVQ_AUTH_EXTL_REF parameter in the sample.
            Assert.Equal(3, copy.Avq_extl_ref_dt.Rows.Count)
            ' SerializeObject also writes the same bytes to the fixed stream file, which
            ' DeSerializeObject reads next.
            Assert.Equal(bytes, File.ReadAllBytes("d:\edk_files\test.strm"))

            ' The argument is Nothing because DeSerializeObject takes its data from the fixed
            ' file.
            form.DeSerializeObject(Nothing)
            ' The result is stored in a private field, so reflection is needed to check it.
            Dim formWerte As AvaloqDokumentWerte = GetType(Form1).GetField("avqwerte", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
            Assert.Equal("edk42", formWerte.Dokumentid)

            ' A stream that holds a type an AvaloqDokumentWerte is not written with is not read.
            werte.ADokumentwerte.Add(New Text.StringBuilder("fremd"))
            ' The file is rewritten with a StringBuilder in the parameter list, a type that
            ' AvaloqDokumentWerteBinder does not accept.
            Using file As New FileStream("d:\edk_files\test.strm", FileMode.Create)
                Call New BinaryFormatter().Serialize(file, werte)
            End Using
            Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() form.DeSerializeObject(Nothing))
        End Using
    End Sub

    <Fact>
    Sub InitReadsHeaderParametersAndExternalReferences()
        Dim werte As AvaloqDokumentWerte = LoadSample()
        ' Partnernr and PersonNr are compared as the integers 4711 and 12, while the other fields
        ' are compared as strings.
        Assert.Equal({4711, 12, "F3", "O9", "DT7", "J", "P1", "A", "L", "R", "Z", "V", "2026-12-16", "B", "S", "edk42"},
                     {werte.Partnernr, werte.PersonNr, werte.FANummer3, werte.Ordernr, werte.Dokumenttypnr, werte.Direkteerstellung,
                      werte.Dokumentpaket, werte.Postzustellung, werte.USLinks, werte.USRechts, werte.Zustaendig, werte.Verantwortlich,
                      werte.Dokumentdatum, werte.BCFrage, werte.Statuswechsel, werte.Dokumentid})
        Assert.Equal({"Anrede=Herr", "Ort=Bern", "AVQ_AUTH_EXTL_REF_x=r0", "AVQ_AUTH_EXTL_REF1_y=r1", "AVQ_AUTH_EXTL_REF2_y=r2"},
                     werte.ADokumentwerte.Cast(Of AvaloqDokumentWert).Select(Function(w) w.Name & "=" & w.Value))
        ' Each row joins its fields with "|". For example, REF2_y is expected as Y|2, and REF_x,
        ' which has no digit, is expected as X|1.
        Assert.Equal({"X|1|r0", "Y|1|r1", "Y|2|r2"},
                     werte.Avq_extl_ref_dt.Rows.Cast(Of Data.DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub

    <Fact>
    Sub LookupsFindByNameOrTechnicalName()
        Dim werte As AvaloqDokumentWerte = LoadSample()
        Assert.Equal("Herr", werte.getAvaloqDokumentWertByName("Anrede").Value)
        Assert.Null(werte.getAvaloqDokumentWertByName("Strasse"))
        ' "Stadt" matches no parameter, so the value is found through the second name, "Ort".
        Assert.Equal("Bern", werte.getAvaloqDokumentWertByName(werte.ADokumentwerte, "Stadt", "Ort").Value)
        Assert.Null(werte.getAvaloqDokumentWertByName(werte.ADokumentwerte, "Stadt", "Strasse"))
    End Sub

    <Fact>
    Sub ClearLeavesNoValue()
        Dim werte As AvaloqDokumentWerte = LoadSample()
        werte.clearAvaloqDokumentWerte()
        Assert.Null(werte.getAvaloqDokumentWertByName("Anrede"))
    End Sub

    <Fact>
    Sub ReadAllReturnsTheTextAndKeepsThePosition()
        Dim stream As New MemoryStream(Text.Encoding.UTF8.GetBytes("Zeile eins" & vbCrLf & "Zeile zwei"))
        ' The position is moved away from 0 to show that ReadAll still returns the text from its
        ' start.
        stream.Position = 4
        Using form As New Form1
            Assert.Equal("Zeile eins" & vbCrLf & "Zeile zwei", form.ReadAll(stream))
        End Using
        ' ReadAll puts the stream back at the position it was given.
        Assert.Equal(4, stream.Position)
    End Sub
End Class
