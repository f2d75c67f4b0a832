Imports System.Windows
Imports System.IO
Imports System.Data

''' <summary>
''' Holds the header values and parameter list read from one XML import file, and marks the class
''' serializable so BinaryFormatter in Form1 can write and read the whole object, including the list
''' and the table.
''' </summary>
<Serializable()> _
Public Class AvaloqDokumentWerte
    Private m_Partnernr As Integer
    Private m_Personnr As Integer
    Private m_fanummer3 As String
    Private m_ordernr As String
    Private m_dokumenttypnr As String
    Private m_direkteErstellung As String
    Private m_dokumentpaket As String
    Private m_Postzustellung As String
    Private m_Zustaendig As String
    Private m_uslinks As String
    Private m_usrechts As String
    Private m_BCFrage As String
    Private m_statuswechsel As String
    Private m_dokumentdatum As String
    Private m_Verantwortlich As String
    ''' <summary>
    ''' After a successful init that found parameters, this refers to the same ArrayList as
    ''' arrDoukmentWerte, not a copy, so clearing one also empties the other.
    ''' </summary>
    Private m_adokumentwerte As ArrayList
    Private m_Dokumentid As String
    Private m_Avq_auth_extl_ref1 As String
    Private m_Avq_auth_extl_ref2 As String
    ''' <summary>
    ''' init clears and rebuilds the columns and rows on every call, so replacing this table through
    ''' Avq_extl_ref_dt before init is allowed; init then fills the replacement.
    ''' </summary>
    Private m_avq_auth_extl_ref_dt As New DataTable
    ''' <summary>
    ''' Grows with each init call and is emptied only by clearAvaloqDokumentWerte, so loading a
    ''' second file without clearing keeps the first file's parameters in front.
    ''' </summary>
    Private arrDoukmentWerte As New ArrayList
    Private objDokumentWert As AvaloqDokumentWert

    ''' <summary>
    ''' Filled by HeaderInfo from the integer PARTNERNR element, which must parse as a whole number.
    ''' </summary>
    Public Property Partnernr() As Integer
        Get
            Return m_Partnernr
        End Get
        Set(ByVal value As Integer)
            m_Partnernr = value
        End Set
    End Property
    Public Property PersonNr() As Integer
        Get
            Return m_Personnr
        End Get
        Set(ByVal Value As Integer)
            m_Personnr = Value
        End Set
    End Property
    Public Property FANummer3() As String
        Get
            Return m_fanummer3
        End Get
        Set(ByVal Value As String)
            m_fanummer3 = Value
        End Set
    End Property
    Public Property Ordernr() As String
        Get
            Return m_ordernr
        End Get
        Set(ByVal Value As String)
            m_ordernr = Value
        End Set
    End Property
    Public Property Dokumenttypnr() As String
        Get
            Return m_dokumenttypnr
        End Get
        Set(ByVal Value As String)
            m_dokumenttypnr = Value
        End Set
    End Property
    Public Property Direkteerstellung() As String
        Get
            Return m_direkteErstellung
        End Get
        Set(ByVal Value As String)
            m_direkteErstellung = Value
        End Set
    End Property
    Public Property Dokumentpaket() As String
        Get
            Return m_dokumentpaket
        End Get
        Set(ByVal Value As String)
            m_dokumentpaket = Value
        End Set
    End Property
    Public Property Postzustellung() As String
        Get
            Return m_Postzustellung
        End Get
        Set(ByVal Value As String)
            m_Postzustellung = Value
        End Set
    End Property
    Public Property Zustaendig() As String
        Get
            Return m_Zustaendig
        End Get
        Set(ByVal Value As String)
            m_Zustaendig = Value
        End Set
    End Property
    Public Property USLinks() As String
        Get
            Return m_uslinks
        End Get
        Set(ByVal Value As String)
            m_uslinks = Value
        End Set
    End Property
    Public Property USRechts() As String
        Get
            Return m_usrechts
        End Get
        Set(ByVal Value As String)
            m_usrechts = Value
        End Set
    End Property
    Public Property BCFrage() As String
        Get
            Return m_BCFrage
        End Get
        Set(ByVal Value As String)
            m_BCFrage = Value
        End Set
    End Property
    Public Property Statuswechsel() As String
        Get
            Return m_statuswechsel
        End Get
        Set(ByVal Value As String)
            m_statuswechsel = Value
        End Set
    End Property
    Public Property Dokumentdatum() As String
        Get
            Return m_dokumentdatum
        End Get
        Set(ByVal Value As String)
            m_dokumentdatum = Value
        End Set
    End Property
    Public Property Verantwortlich() As String
        Get
            Return m_Verantwortlich
        End Get
        Set(ByVal Value As String)
            m_Verantwortlich = Value
        End Set
    End Property
    Public Property ADokumentwerte() As ArrayList
        Get
            Return m_adokumentwerte
        End Get
        Set(ByVal Value As ArrayList)
            m_adokumentwerte = Value
        End Set
    End Property
    Public Property Dokumentid() As String
        Get
            Return m_Dokumentid
        End Get
        Set(ByVal value As String)
            m_Dokumentid = value
        End Set
    End Property
    Public Property Avq_auth_extl_ref1() As String
        Get
            Return m_Avq_auth_extl_ref1
        End Get
        Set(ByVal value As String)
            m_Avq_auth_extl_ref1 = value
        End Set
    End Property
    Public Property Avq_auth_extl_ref2() As String
        Get
            Return m_Avq_auth_extl_ref2
        End Get
        Set(ByVal value As String)
            m_Avq_auth_extl_ref2 = value
        End Set
    End Property
    Public Property Avq_extl_ref_dt() As DataTable
        Get
            Return m_avq_auth_extl_ref_dt
        End Get
        Set(ByVal value As DataTable)
            m_avq_auth_extl_ref_dt = value
        End Set
    End Property
    ''' <summary>
    ''' Reads the children of each top-level node, which in practice are the root element's
    ''' children. Tag names are uppercased first, so matching ignores case. ACTIONID and CREATORTG
    ''' are recognised but not stored, and unknown tags are skipped. A non-numeric PARTNERNR or
    ''' PERSONNR makes the integer conversion throw to the caller.
    ''' </summary>
    Function HeaderInfo(ByRef doc As Xml.XmlDocument, ByVal xmlfile As String)
        For Each knoten As Xml.XmlNode In doc.ChildNodes
            For Each knotein As Xml.XmlNode In knoten.ChildNodes
                Select Case UCase(knotein.Name)
                    Case "ACTIONID"

                    Case "CREATORTG"

                    Case "PARTNERNR"
                        Me.Partnernr = CType(knotein.InnerText, Integer)
                    Case "PERSONNR"
                        Me.PersonNr = CType(knotein.InnerText, Integer)
                    Case "FANUMMER3"
                        Me.FANummer3 = knotein.InnerText
                    Case "ORDERNR"
                        Me.Ordernr = knotein.InnerText
                    Case "DOKUMENTTYPNR"
                        Me.Dokumenttypnr = knotein.InnerText
                    Case "DIREKTEERSTELLUNG"
                        Me.Direkteerstellung = knotein.InnerText
                    Case "DOKUMENTPAKET"
                        Me.Dokumentpaket = knotein.InnerText
                    Case "POSTZUSTELLUNG"
                        Me.Postzustellung = knotein.InnerText
                    Case "USLINKS"
                        Me.USLinks = knotein.InnerText
                    Case "USRECHTS"
                        Me.USRechts = knotein.InnerText
                    Case "ZUSTAENDIG"
                        Me.Zustaendig = knotein.InnerText
                    Case "VERANTWORTLICH"
                        Me.Verantwortlich = knotein.InnerText
                    Case "DOKUMENTDATUM"
                        Me.Dokumentdatum = knotein.InnerText
                    Case "BC"
                        Me.BCFrage = knotein.InnerText
                    Case "STATUSWECHSEL"
                        Me.Statuswechsel = knotein.InnerText
                    Case "DOKUMENTID"
                        Me.Dokumentid = knotein.InnerText

                End Select
            Next
        Next
    End Function
    ''' <summary>
    ''' Must run before the lookup methods, since it loads the file, reads the header, then turns
    ''' every action/dokwerte/parameter node into an AvaloqDokumentWert. Parameters whose names
    ''' carry an external reference prefix also get a row in the reference table. A load or header
    ''' error shows a message and is rethrown, while an error in one parameter shows a message and
    ''' skips to the next.
    ''' </summary>
    Function init(ByVal xmlImportFile As FileInfo)
        Try
            Dim doc As New Xml.XmlDocument
            doc.Load(xmlImportFile.FullName)
            HeaderInfo(doc, xmlImportFile.FullName)
            Dim xmlFeldwerte As Xml.XmlNodeList = doc.SelectNodes("action/dokwerte/parameter")

            ' Rows are cleared before columns because the table must be empty of data for the
            ' schema reset; the three columns added without a type hold strings.
            Avq_extl_ref_dt.Rows.Clear()
            Avq_extl_ref_dt.Columns.Clear()
            Avq_extl_ref_dt.Columns.Add("Doktype")
            Avq_extl_ref_dt.Columns.Add("RefNr")
            Avq_extl_ref_dt.Columns.Add("avq_auth_extl_ref")

            If xmlFeldwerte.Count > 0 Then
                For Each xmlDokumentwert As Xml.XmlNode In xmlFeldwerte
                    Try
                        ' A parameter without a name or value child gives Nothing here, and
                        ' reading InnerText then throws; the inner Catch reports it and moves on.
                        Dim Fieldname As String = xmlDokumentwert.SelectSingleNode("name").InnerText
                        Dim Fieldvalue As String = xmlDokumentwert.SelectSingleNode("value").InnerText
                        Me.objDokumentWert = New AvaloqDokumentWert(Fieldname, Fieldvalue)
                        ' The value is listed before the reference check, so a parameter that
                        ' later fails in this block still stays in arrDoukmentWerte without a
                        ' table row.
                        Me.arrDoukmentWerte.Add(Me.objDokumentWert)

                        Dim GridField As String = Fieldname
                        Dim GridFieldValue As String = ""

                        ' The three prefixes exclude each other, because after REF a name has
                        ' either "_" or a digit, so at most one of the inner blocks runs.
                        If UCase(Fieldname).IndexOf("AVQ_AUTH_EXTL_REF_") > -1 Or UCase(Fieldname).IndexOf("AVQ_AUTH_EXTL_REF1_") > -1 Or UCase(Fieldname).IndexOf("AVQ_AUTH_EXTL_REF2_") > -1 Then
                            If UCase(Fieldname).IndexOf("AVQ_AUTH_EXTL_REF_") > -1 Then
                                GridField = "AVQ_AUTH_EXTL_REF"
                                ' The offset 18 is the length of "AVQ_AUTH_EXTL_REF_", so the
                                ' suffix is read as if the prefix starts the name. For example,
                                ' "avq_auth_extl_ref_abc" becomes GridField AVQ_AUTH_EXTL_REF with
                                ' the suffix "ABC", uppercased.
                                GridFieldValue = UCase(Fieldname).Substring(18, Len(Fieldname) - 18)
                            End If
                            If UCase(Fieldname).IndexOf("AVQ_AUTH_EXTL_REF1_") > -1 Then
                                GridField = "AVQ_AUTH_EXTL_REF1"
                                ' The offset 19 is the length of "AVQ_AUTH_EXTL_REF1_". For
                                ' example, "avq_auth_extl_ref1_x" gives the suffix "X".
                                GridFieldValue = UCase(Fieldname).Substring(19, Len(Fieldname) - 19)
                            End If
                            If UCase(Fieldname).IndexOf("AVQ_AUTH_EXTL_REF2_") > -1 Then
                                GridField = "AVQ_AUTH_EXTL_REF2"
                                GridFieldValue = UCase(Fieldname).Substring(19, Len(Fieldname) - 19)
                            End If

                        End If
                        ' Ordinary parameter names fall through with no row. The prefixes REF and
                        ' REF1 both produce RefNr 1, and REF2 produces RefNr 2. For example,
                        ' "avq_auth_extl_ref2_ABC" with value "77" adds the row ("ABC", "2",
                        ' "77").
                        Select Case UCase(GridField)
                            Case "AVQ_AUTH_EXTL_REF", "AVQ_AUTH_EXTL_REF1"
                                Dim ndr As DataRow = Avq_extl_ref_dt.NewRow
                                ndr(0) = GridFieldValue
                                ndr(1) = 1
                                ndr(2) = Fieldvalue
                                Avq_extl_ref_dt.Rows.Add(ndr)
                            Case "AVQ_AUTH_EXTL_REF2"
                                Dim ndr2 As DataRow = Avq_extl_ref_dt.NewRow
                                ndr2(0) = GridFieldValue
                                ndr2(1) = 2
                                ndr2(2) = Fieldvalue
                                Avq_extl_ref_dt.Rows.Add(ndr2)
                        End Select
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                Next
                ' Only assigned when the file had parameters, so a file without them leaves
                ' ADokumentwerte as it was before.
                Me.ADokumentwerte = arrDoukmentWerte
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Searches the class's own list and keeps going after a hit, so with duplicate names the last
    ''' match wins; no match returns Nothing. The name comparison is late-bound on each item.
    ''' </summary>
    Function getAvaloqDokumentWertByName(ByVal name As String) As AvaloqDokumentWert
        Dim ergebnis As AvaloqDokumentWert = Nothing
        For i As Integer = 0 To arrDoukmentWerte.Count - 1
            If arrDoukmentWerte.Item(i).name = name Then
                ergebnis = arrDoukmentWerte.Item(i)
            End If
        Next
        Return ergebnis
    End Function
    ''' <summary>
    ''' Searches the given list and returns the first item whose name equals either the display name
    ''' or the technical name. Any exception, such as a Nothing list, is swallowed and the function
    ''' ends returning Nothing.
    ''' </summary>
    Function getAvaloqDokumentWertByName(ByVal aDokumentwerte As ArrayList, ByVal name As String, ByVal Techname As String) As AvaloqDokumentWert
        Try
            For i As Integer = 0 To aDokumentwerte.Count - 1
                Dim objDW As AvaloqDokumentWert

                objDW = aDokumentwerte.Item(i)
                If aDokumentwerte.Item(i).name = name Or aDokumentwerte.Item(i).name = Techname Then
                    Return objDW
                End If
            Next
            Return Nothing

        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Empties the list that ADokumentwerte shares after init, so callers holding that reference
    ''' see it empty too.
    ''' </summary>
    Sub clearAvaloqDokumentWerte()
        arrDoukmentWerte.Clear()
    End Sub
  
End Class
Public Class Form1
    ''' <summary>
    ''' DeSerializeObject replaces this instance with the object read from the file, so later uses
    ''' see the restored copy.
    ''' </summary>
    Private avqwerte As New AvaloqDokumentWerte
    ''' <summary>
    ''' Round-trips the object through the file. The value changed after saving is overwritten when
    ''' reading back, so the message shows "offedk1234" if both steps succeed.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        avqwerte.Dokumentid = "offedk1234"
        SerializeObject(avqwerte)
        avqwerte.Dokumentid = "offedk"
        DeSerializeObject(avqwerte)
        MsgBox(avqwerte.Dokumentid)
    End Sub


    ''' <summary>
    ''' Serializes into memory, writes those bytes to a fixed file path that FileMode.Create
    ''' overwrites, and returns the same bytes. If serialization fails, the message is shown and
    ''' whatever the memory stream holds is still written.
    ''' </summary>
    Function SerializeObject(ByVal What As Object) As Byte()
        'Objekt bereitstellen
        Dim Datenstrom As New MemoryStream
        Dim Formatierer As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Try
            Formatierer.Serialize(Datenstrom, What)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


        Dim fsi As New FileStream("d:\edk_files\test.strm", FileMode.Create, FileAccess.Write)
        Datenstrom.WriteTo(fsi)
        fsi.Flush()
        fsi.Close()

        'Zurückgeben
        Datenstrom.Close()
        ' MemoryStream.ToArray still works after Close, so the bytes can be returned once the
        ' stream is closed.
        Return Datenstrom.ToArray
    End Function
    ''' <summary>
    ''' Reads the fixed file and assigns the result straight to avqwerte instead of returning it.
    ''' The binder set here decides which types the formatter resolves while reading. Finally closes
    ''' the file even when deserialization throws.
    ''' </summary>
    Function DeSerializeObject(ByVal What As Object) As Byte()
        Dim fsi As New FileStream("d:\edk_files\test.strm", FileMode.OpenOrCreate)
        Dim Formatierer As New Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New AvaloqDokumentWerteBinder}
        Try
            avqwerte = Formatierer.Deserialize(fsi)
        Finally
            fsi.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole stream as text and puts the position back where it was, so the caller's
    ''' reading or writing continues unaffected.
    ''' </summary>
    Public Function ReadAll(ByVal memStream As MemoryStream) As String

        Dim lngCurrPos As Long = memStream.Position
        memStream.Position = 0
        ' The reader is not disposed, because disposing a StreamReader would also close memStream
        ' for the caller.
        Dim sr As StreamReader = New StreamReader(memStream)
        Dim tmp As String = sr.ReadToEnd
        memStream.Position = lngCurrPos
        Return tmp
    End Function

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
