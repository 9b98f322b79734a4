' Converts a comma-separated export into one XML document and puts the matching XSL stylesheet
' beside it. Main builds the input path from a drive letter, creates the shared lists in grpAL,
' and has ReadCsvFile sort every line into one list by the tag in its first field. WriteXmlFile
' then opens the output and calls one writer per list in a fixed order. Each writer turns its
' list's rows into elements by field position. The lists must exist before ReadCsvFile runs, and
' xslName must be set before WriteXmlFile runs, because both are module-level state shared across
' these calls.
Imports System.IO
Imports System.Text
Imports System.Xml
Module DplExchange

    ' ***********************************************************************
    '   DplExchange                 ver 1.0                     2007.01.24
    ' ***********************************************************************
    '
    '------------------------------------------------------------------------
    '   Csvファイルを読み込み、Xmlファイルへと書き込みます。
    '
    '------------------------------------------------------------------------
    '   修正履歴
    '       2007.01.24
    '               新規作成
    '
    '------------------------------------------------------------------------

#Region "変数"

    ' ***********************************************************************

    ' -----------------------------------------------------------------------
    ' 定数
    ' -----------------------------------------------------------------------
    Private Const CsvPath As String = "\CRESTAM\KPKG\WORK\DPLTMPFILE.csv"
    ''' <summary>
    ''' Both paths are rooted at the drive given on the command line. Main prefixes "X:" and swaps
    ''' the backslashes for the platform separator before using them, so drive D gives
    ''' D:\CRESTAM\KPKG\WORK\DPLTMPFILE.csv for the input.
    ''' </summary>
    Private Const xslPath As String = "\CRESTAM\KPKG\WORK\XSL\DplFormat.xsl"
    ''' <summary>
    ''' The quoted stylesheet name is appended to this text. For xslName plan.xsl the processing
    ''' instruction reads type='text/xsl' href='plan.xsl'.
    ''' </summary>
    Private Const piText As String = "type='text/xsl' href="
    ''' <summary>
    ''' This is the highest index of grpAL, not its length, so there are Ngrp + 1 = 11 lists, one
    ''' per tag 01_Line through 11_Hole. The 11_Hole case and WriteHoleInf address the last list
    ''' through this constant.
    ''' </summary>
    Private Const Ngrp As Integer = 10

#End Region

#Region "モジュール変数"
    ''' <summary>
    ''' Shared between the reader and every writer. Each list holds whole raw CSV lines, not parsed
    ''' values. Field 0 of every line is the tag, so the writers read their data from index 1
    ''' onward.
    ''' </summary>
    Public grpAL(Ngrp) As ArrayList
    ''' <summary>
    ''' Holds the drive letter without a colon, as given in the first argument. Main appends ":"
    ''' itself.
    ''' </summary>
    Public cadDrive As String
    ''' <summary>
    ''' Set in Main from the output name and read by WriteXmlFile for the href. Main also uses it to
    ''' name the stylesheet copy, so the two always agree.
    ''' </summary>
    Public xslName As String
#End Region

#Region "関数定義"

    ' ***********************************************************************
    Public Sub Main(ByVal CmdArgs() As String)
        ' -------------------------------------------------------------------
        '   機能      : コマンド行で与えられた各オプションをパースし、
        '               内容に沿った関数の呼び出しを行う
        '   返り値    : なし
        ' -------------------------------------------------------------------

        Dim CsvFile As String
        ' Main runs the whole conversion in order: argument check, input lookup, list creation,
        ' reading, XML writing and stylesheet copy. An early Exit Sub leaves no output at all.
        Dim XmlPath As String
        Dim cnt As Integer
        Dim Flg As Boolean

        ' ***********************************************************************

        If CmdArgs.Length < 2 Then
            ' With fewer than two arguments only the usage text is printed. Nothing is read,
            ' written or copied.
            Console.WriteLine("Usage : ")
            Console.WriteLine(vbTab & "DplExchange [Drive] [XmlFilePath]")
            Console.WriteLine(vbTab & "In file do not instruction.")
            Exit Sub
        End If
        ' The first argument is the drive letter and the second the full output XML path. Any
        ' extra arguments are ignored.
        cadDrive = CmdArgs(0)
        ' Tracing the rules with argument "D": the result is D:\CRESTAM\KPKG\WORK\DPLTMPFILE.csv,
        ' with backslashes replaced by Path.DirectorySeparatorChar.
        CsvFile = cadDrive & ":" & CsvPath.Replace("\"c, Path.DirectorySeparatorChar)
        XmlPath = CmdArgs(1)
        ' A missing input stops the run before the XML file is created or the stylesheet is
        ' copied.
        If Not File.Exists(CsvFile) Then
            Console.WriteLine("入力ファイルがありません")
            Exit Sub
        End If
        ' CSVファイルを読み込み、ArrayListに格納する
        Flg = True
        ' The lists must exist before reading. Otherwise ArrayList.Add on Nothing would throw
        ' inside ReadCsvFile's inner Try, which would end the reading silently with nothing
        ' stored. The loop runs 0 To Ngrp, so all 11 slots are filled.
        For cnt = 0 To Ngrp
            grpAL(cnt) = New ArrayList
        Next
        ' Whatever rows were stored before reading stopped are what the writers see. The XML is
        ' written whatever the read produced, even with every list empty.
        Flg = ReadCsvFile(CsvFile)
        ' This must happen before WriteXmlFile, which embeds the name in the processing
        ' instruction. For C:\out\plan.xml it yields plan.xsl.
        xslName = Path.GetFileNameWithoutExtension(XmlPath) & ".xsl"
        '
        ' ArrayListの内容をXMLファイルへ書き込み
        ' 加工領域情報
        '
        WriteXmlFile(XmlPath)
        Dim fileTarget As String
        Dim fileTargetcopy As String
        ' The source stylesheet lives at a fixed place on the same drive as the input CSV.
        fileTarget = cadDrive & ":" & xslPath.Replace("\"c, Path.DirectorySeparatorChar)
        ' With an output of C:\out\plan.xml this target becomes C:\out\plan.xsl. The href written
        ' into the XML is the bare name plan.xsl, so the stylesheet has to sit in the same folder
        ' as the XML.
        fileTargetcopy = Path.Combine(Path.GetDirectoryName(XmlPath), xslName)
        ' Overwrite is True, so an existing stylesheet of that name beside the XML is replaced. If
        ' the source stylesheet is absent the copy throws, and by then the XML has already been
        ' written and closed.
        Call File.Copy(fileTarget, fileTargetcopy, True)

    End Sub

    ' ***********************************************************************
    Public Function ReadCsvFile(ByVal path As String) As Boolean
        ' -------------------------------------------------------------------
        '   機能      : テキストファイルを読み込みArrayListに格納する
        '   返り値    : True or False
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim ret As Boolean, eof As Boolean
        ' Reads the file with the VB file-number API, one line at a time. It routes each line by
        ' its first field into the list for that tag and drops lines with any other first field.
        Dim FileNo As Integer
        Dim buf As String

        ' ***********************************************************************
        Try
            ' ファイルのオープン
            FileNo = FreeFile()
            ' FreeFile supplies an unused file number. If opening fails, the outer Catch handles
            ' it, nothing is read, and the lists stay as Main created them.
            FileOpen(FileNo, path, OpenMode.Input)

            ' ファイル終端まで行を読み込む
            eof = False
            ' The loop ends only through an exception. LineInput raises one at end of file, and
            ' the inner Catch turns that, or any other error on a line, into eof = True, so a
            ' failure mid-file keeps earlier rows and skips the rest.
            Do Until (eof = True)
                Try
                    ' 1行読み込み、データタイプが格納されているフィールドを検索
                    buf = LineInput(FileNo)
                    ' The whole line is split, but only the first field is examined, because of
                    ' the Exit For after the Select Case.
                    For Each str As String In Split(buf, ",")
                        ' Tags must match the text exactly. For example, "02_Press,P1,..." has
                        ' first field "02_Press" and is stored whole in grpAL(1).
                        Select Case str
                            Case "01_Line"     '加工工程名がLine
                                ' The unsplit line is stored, so each writer splits it again and
                                ' uses the same field indexes as the CSV.
                                grpAL(0).Add(buf)
                            Case "02_Press"    '加工工程名がPress
                                grpAL(1).Add(buf)
                            Case "03_Subcrd"   'Subcrd
                                grpAL(2).Add(buf)
                            Case "04_StartPoint" '原点
                                grpAL(3).Add(buf)
                            ' The tag is matched as written here, including the space after 05_. A
                            ' line must carry exactly that text to reach grpAL(4) and
                            ' WriteStageCenter.
                            Case "05_ StageCenter"
                                grpAL(4).Add(buf)
                            Case "06_DieCenter"
                                grpAL(5).Add(buf)
                            Case "07_PanelPoint"
                                grpAL(6).Add(buf)
                            Case "08_DieParts"
                                grpAL(7).Add(buf)
                            Case "09_Pierce"
                                grpAL(8).Add(buf)
                            Case "10_CamProperty"
                                grpAL(9).Add(buf)
                            Case "11_Hole"
                                ' 11_Hole rows go to the last slot, index Ngrp = 10, which
                                ' WriteHoleInf reads.
                                grpAL(Ngrp).Add(buf)
                            Case Else
                        End Select
                        ' Leaving after the first field means each line lands in at most one list,
                        ' even if later fields hold tag-like text. A line whose first field
                        ' matches no case, such as a header or a blank line, is not stored
                        ' anywhere.
                        Exit For
                    Next
                    eof = False
                Catch excpt As Exception
                    eof = True
                End Try
            Loop
            ' Reached on normal completion, because the end-of-file exception is absorbed by the
            ' inner Catch. It is skipped only when an exception escapes to the outer Catch.
            FileClose(FileNo)
        Catch excpt As Exception
            ret = False
        End Try
        Return ret
    End Function

    ' ***********************************************************************
    Public Sub WriteXmlFile(ByVal Path As String)
        ' -------------------------------------------------------------------
        '   機能      : XmlTextwriterの設定を行う
        '   返り値    : なし
        '
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim xmlWriter As XmlTextWriter = Nothing

        ' ***********************************************************************

        ' インスタンス化
        xmlWriter = New XmlTextWriter(Path, Encoding.Default)
        ' XmlTextWriter created on a path creates or overwrites that file. Encoding.Default is the
        ' platform default encoding, and the declaration's encoding attribute follows it.
        Try
            ' Each writer appends at the writer's current position, so the order of these calls is
            ' the element order in the output. Moving a call also moves its elements into whatever
            ' wrapper is open at that point.
            With xmlWriter
                ' 見栄え重視
                .Formatting = Formatting.Indented
                ' インデント数
                .Indentation = 2
                ' ファイルの先頭部分 Xmlファイルの宣言？
                .WriteStartDocument(True)
                'xslファイルの参照
                Dim textPI As String
                ' The result for xslName plan.xsl is type='text/xsl' href='plan.xsl'. This is a
                ' bare name, which is why Main copies the stylesheet next to the XML.
                textPI = piText & "'" & xslName & "'"
                ' The processing instruction must come before the root element to sit in the
                ' prolog. WriteStartDocument(True) has already written the declaration with
                ' standalone="yes".
                .WriteProcessingInstruction("xml-stylesheet", textPI)
                ' コメントの挿入
                .WriteComment("DieLayout Attribute List")
                ' <ProcessLayoutPlan>の書き込み
                .WriteStartElement("ProcessLayoutPlan")

                '
                ' generate main element
                '
                ' <LineProduct>
                WriteLineInf(xmlWriter)
                ' <PressMachine>
                WriteMachineInf(xmlWriter)
                ' <Examination>
                WriteCoordInf(xmlWriter)
                ' Position is opened here because WriteStartPoint, WriteStageCenter,
                ' WriteDieCenter and WritePanelPoint write their elements with no wrapper of their
                ' own.
                .WriteStartElement("Position")
                ' <StartPoint>
                WriteStartPoint(xmlWriter)
                ' <StageCenter>
                WriteStageCenter(xmlWriter)
                ' <DieCenter>
                WriteDieCenter(xmlWriter)
                ' <PanelPoint>
                WritePanelPoint(xmlWriter)
                .WriteEndElement()         '</Position>
                ' PlacementParts holds Construction, which wraps the DieParts elements, followed
                ' by the Pierce and Cam elements as siblings of Construction.
                .WriteStartElement("PlacementParts")
                .WriteStartElement("Construction")
                ' <DieParts>
                WriteDieParts(xmlWriter)
                ' Closes Construction, so Pierce and Cam are written directly under
                ' PlacementParts.
                .WriteEndElement()
                ' <Pierce>
                WritePierce(xmlWriter)
                ' <CamProperty>
                WriteCamProperty(xmlWriter)
                .WriteEndElement()        '</PlacementParts>
                ' ProcessingParts wraps the single HoleProcessing section written by WriteHoleInf.
                .WriteStartElement("ProcessingParts")
                ' <HoleProcessing>
                WriteHoleInf(xmlWriter)
                .WriteEndElement()     '</ProcessingParts>
            End With
        Finally
            ' </ProcessLayoutPlan>
            xmlWriter.WriteEndElement()
            ' The Finally also runs when a writer throws, for example on a short row.
            ' WriteEndElement then closes only the innermost open element, and WriteEndDocument
            ' closes every element still open, so the file ends well-formed but cut short. The
            ' exception then continues to Main.
            xmlWriter.WriteEndDocument()
            ' Close flushes and releases the file. Main copies the stylesheet only after this
            ' method returns without an exception.
            xmlWriter.Close()
        End Try
    End Sub

    ' ***********************************************************************
    Public Sub WriteLineInf(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <LineProduct>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        ' Code 0 is the list for 01_Line rows. A LineProduct element is written only when at least
        ' one such row exists, unlike the other writers, which also check Count.
        Dim code As Integer = 0
        Dim numFg As Integer, j As Integer

        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True OrElse grpAL(code).Count = 0 Then
            Exit Sub
        End If

        ' Only the first 01_Line row is used. With no such row, no LineProduct is written.
        buf = grpAL(code).Item(0).ToString
        ' For example, the line "01_Line,2,90,2,A,B" splits into fields 0 to 5.
        tbuf = Split(buf, ",")

        With writer
            ' <LineProduct>の書き込み
            .WriteStartElement("LineProduct")
            .WriteElementString("Quantity", tbuf(1))
            .WriteElementString("Rotation", tbuf(2))

            ' Field 3 is the number of figure names that follow. In the example it is 2. CInt
            ' throws on non-numeric text, which ends the document through WriteXmlFile's Finally.
            numFg = CInt(tbuf(3))

            ' 図面数で展開
            If numFg > 0 Then
                ' A count of zero or less writes a LineProduct with no Figure children. A count
                ' larger than the number of name fields present runs past the array and throws.
                For j = 1 To numFg
                    .WriteStartElement("Figure")
                    .WriteAttributeString("No", "", CStr(j))
                    ' The j + 3 offset skips fields 0 to 3. In the example, Figure No=1 gets
                    ' ObjName A from field 4 and No=2 gets B from field 5.
                    .WriteAttributeString("ObjName", "", tbuf(j + 3))
                    .WriteEndElement()       '</Figure>
                Next
            End If
            ' </LineProduct>
            .WriteEndElement()
        End With
    End Sub

    ' ***********************************************************************
    Public Sub WriteMachineInf(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <PressMachine>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer
        ' Code 1 is the 02_Press list. Main always creates the lists, so an empty list gives an
        ' empty PressMachine element rather than none.
        Dim code As Integer = 1
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If
        With writer
            ' <PressMachine>の書き込み
            .WriteStartElement("PressMachine")
            ' Rows are written in file order, unsorted. Each row needs at least 19 fields, indexes
            ' 0 to 18, or the indexing throws.
            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                .WriteStartElement("Press")       '<Press>の書き込み
                ' Attributes must be written right after WriteStartElement and before any child
                ' element, so Id from field 1 comes ahead of Plant and Name.
                .WriteAttributeString("Id", "", tbuf(1))
                .WriteElementString("Plant", tbuf(2))
                .WriteElementString("Name", tbuf(3))
                ' Feed groups Dir, the Vct vector and Stroke, Level and Base, taken from fields 4
                ' to 10 in order.
                .WriteStartElement("Feed")          '<Feed>の書き込み
                .WriteElementString("Dir", tbuf(4))
                .WriteStartElement("Vct")           '<Vct>の書き込み
                .WriteAttributeString("X", "", tbuf(5))
                .WriteAttributeString("Y", "", tbuf(6))
                .WriteAttributeString("Z", "", tbuf(7))
                .WriteEndElement()                '</Vct>
                .WriteElementString("Stroke", tbuf(8))
                .WriteElementString("Level", tbuf(9))
                .WriteElementString("Base", tbuf(10))
                .WriteEndElement()              '</Feed>
                .WriteElementString("Stage", tbuf(11))
                .WriteElementString("LiftStroke", tbuf(12))
                .WriteElementString("ClampStroke", tbuf(13))
                .WriteElementString("TransfaMode", tbuf(14))
                .WriteElementString("DieHight", tbuf(15))
                ' <Model>の書き込み
                .WriteStartElement("Model")
                ' Model takes its two attributes from fields 16 and 17 and its text content from
                ' field 18. The attributes have to precede WriteString.
                .WriteAttributeString("FilePath", "", tbuf(16))
                .WriteAttributeString("FileName", "", tbuf(17))
                .WriteString(tbuf(18))
                .WriteEndElement()                '</Model>
                .WriteEndElement()                '</Press>
            Next
            .WriteEndElement()
        End With

    End Sub

    ' ***********************************************************************
    Public Sub WriteCoordInf(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <Examination>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer, obj As Integer
        ' Code 2 is the 03_Subcrd list. It writes one Examination element with a Direction per
        ' row, in file order. Each row needs 19 fields, indexes 0 to 18.
        Dim code As Integer = 2
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If
        With writer
            ' <Examination>の書き込み
            .WriteStartElement("Examination")

            For icnt = 0 To grpAL(code).Count() - 1

                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                .WriteStartElement("Direction")   '<Direction>の書き込み
                .WriteAttributeString("Name", "", tbuf(1))
                .WriteAttributeString("Proc", "", tbuf(2))
                .WriteAttributeString("Type", "", tbuf(3))
                .WriteAttributeString("Id", "", tbuf(4))

                .WriteElementString("ObjName", tbuf(5))

                ' Coordinate holds BaseCoord named by field 6, the Center point from fields 7 to
                ' 9, then three Rotation entries.
                .WriteStartElement("Coordinate")  '<Coordinate>の書き込み
                .WriteStartElement("BaseCoord")   '<BaseCoord>の書き込み
                .WriteAttributeString("Name", "", tbuf(6))
                .WriteEndElement()                '</BaseCoord>
                '<Center>の書き込み
                .WriteStartElement("Center")      '<Center>の書き込み
                .WriteAttributeString("X", "", tbuf(7))
                .WriteAttributeString("Y", "", tbuf(8))
                .WriteAttributeString("Z", "", tbuf(9))
                .WriteEndElement()                '</Center>

                ' 回転行列の書き込み
                For obj = 10 To 18 Step 3               '<Rotation>の書き込み
                    ' The loop runs with obj = 10, 13 and 16, giving three Rotation elements whose
                    ' No, Axis and Angle come from fields 10-12, 13-15 and 16-18.
                    .WriteStartElement("Rotation")
                    .WriteAttributeString("No", "", tbuf(obj))
                    .WriteAttributeString("Axis", "", tbuf(obj + 1))
                    .WriteAttributeString("Angle", "", tbuf(obj + 2))
                    .WriteEndElement()                '</Rotation>
                Next

                .WriteEndElement()                '</Coordinate>
                .WriteEndElement()                '</Direction>

            Next
            .WriteEndElement()
        End With

    End Sub


    ' ***********************************************************************
    Public Sub WriteStartPoint(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <StartPoint>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer
        ' Code 3 is the 04_StartPoint list. There is no wrapper of its own: each row becomes a
        ' StartPoint directly inside Position, and an empty list writes nothing. Each row needs 9
        ' fields.
        Dim code As Integer = 3
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If
        With writer
            ' <StartPoint>の書き込み

            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                .WriteStartElement("StartPoint")      '<StartPoint>の書き込み
                .WriteAttributeString("KeyNo", "", tbuf(1))
                .WriteAttributeString("ObjName", "", tbuf(2))
                ' Value uses fields 3 to 5 and Gravity uses fields 6 to 8, each as X, Y, Z.
                .WriteStartElement("Value")           '<Value>の書き込み
                .WriteAttributeString("X", "", tbuf(3))
                .WriteAttributeString("Y", "", tbuf(4))
                .WriteAttributeString("Z", "", tbuf(5))
                .WriteEndElement()                    '</Value>
                .WriteStartElement("Gravity")         '<Gravity>の書き込み
                .WriteAttributeString("X", "", tbuf(6))
                .WriteAttributeString("Y", "", tbuf(7))
                .WriteAttributeString("Z", "", tbuf(8))
                .WriteEndElement()                    '</Gravity>
                .WriteEndElement()
            Next

        End With

    End Sub

    ' ***********************************************************************
    Public Sub WriteStageCenter(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <StageCenter>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer
        ' Code 4 is the "05_ StageCenter" list. Each row becomes a StageCenter directly inside
        ' Position and needs 7 fields.
        Dim code As Integer = 4
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If
        With writer
            ' <StageCenter>の書き込み
            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                .WriteStartElement("StageCenter")      '<StageCenter>の書き込み
                .WriteAttributeString("Proc", "", tbuf(1))
                ' ObjName comes from field 3 but is written before StageNo from field 2, because
                ' attributes cannot follow a child element.
                .WriteAttributeString("ObjName", "", tbuf(3))
                .WriteElementString("StageNo", tbuf(2))
                .WriteStartElement("Value")           '<Value>の書き込み
                .WriteAttributeString("X", "", tbuf(4))
                .WriteAttributeString("Y", "", tbuf(5))
                .WriteAttributeString("Z", "", tbuf(6))
                .WriteEndElement()                    '</Value>
                .WriteEndElement()
            Next

        End With

    End Sub

    ' ***********************************************************************
    Public Sub WriteDieCenter(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <DieCenter>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer
        ' Code 5 is the 06_DieCenter list. Each row needs 14 fields, with ObjName in the last one,
        ' field 13.
        Dim code As Integer = 5
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If
        ' ArrayList.Sort compares whole line strings in place. Every line starts with the same
        ' tag, so the Id field decides the order as text: "06_DieCenter,10,..." sorts before
        ' "06_DieCenter,9,...".
        grpAL(code).Sort()
        With writer
            ' <DieCenter>の書き込み
            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                .WriteStartElement("DieCenter")       '<DieCenter>の書き込み
                .WriteAttributeString("Id", "", tbuf(1))
                .WriteAttributeString("Proc", "", tbuf(2))
                .WriteElementString("GrpName", tbuf(3))
                ' ObjName is the last CSV field but is written second, right after GrpName. Base,
                ' Center and Distance then follow from fields 4-6, 7-9 and 10-12.
                .WriteElementString("ObjName", tbuf(13))
                .WriteStartElement("Base")            '<Base>の書き込み
                .WriteAttributeString("X", "", tbuf(4))
                .WriteAttributeString("Y", "", tbuf(5))
                .WriteAttributeString("Z", "", tbuf(6))
                .WriteEndElement()                    '</Base>
                '<Center>の書き込み
                .WriteStartElement("Center")          '<Center>の書き込み
                .WriteAttributeString("X", "", tbuf(7))
                .WriteAttributeString("Y", "", tbuf(8))
                .WriteAttributeString("Z", "", tbuf(9))
                .WriteEndElement()                    '</Center>
                '<Distance>の書き込み
                .WriteStartElement("Distance")        '<Distance>の書き込み
                .WriteAttributeString("X", "", tbuf(10))
                .WriteAttributeString("Y", "", tbuf(11))
                .WriteAttributeString("Z", "", tbuf(12))
                .WriteEndElement()                    '</Distance>

                .WriteEndElement()                     '</DieCenter>

            Next

        End With

    End Sub

    ' ***********************************************************************
    Public Sub WritePanelPoint(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <PanelPoint>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String, cnt As Integer
        Dim icnt As Integer
        ' Code 6 is the 07_PanelPoint list. Rows are written in file order without sorting.
        Dim code As Integer = 6
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If
        With writer
            ' <PanelPoint>の書き込み
            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                ' cnt is the number of fields. A row of 24 fields has UBound 23, so cnt is 24 and
                ' the row passes. A row of 23 fields gives cnt 23 and fails the check, since field
                ' 23 holds ObjName.
                cnt = UBound(tbuf) - LBound(tbuf) + 1
                If cnt <= 23 Then
                    Console.WriteLine("パネルポイントデータのフィールドが足りない")
                    ' A short row ends the whole method. Earlier PanelPoint elements stay, and
                    ' later rows are skipped. No element is open at this point, so the nesting
                    ' stays intact.
                    Exit Sub
                End If

                .WriteStartElement("PanelPoint") '<PanelPoint>の書き込み
                .WriteAttributeString("Id", "", tbuf(1))
                .WriteAttributeString("Proc", "", tbuf(2))
                ' Field 23 is the highest index this writer reads, and it is what the count check
                ' above guards.
                .WriteAttributeString("ObjName", "", tbuf(23))
                .WriteElementString("GrpName", tbuf(3))
                .WriteElementString("BottomNo", tbuf(4))
                .WriteStartElement("Base")        '<Base>の書き込み
                .WriteAttributeString("X", "", tbuf(5))
                .WriteAttributeString("Y", "", tbuf(6))
                .WriteAttributeString("Z", "", tbuf(7))
                .WriteEndElement()                '</Base>
                .WriteStartElement("Center")      '<Center>の書き込み
                .WriteAttributeString("X", "", tbuf(8))
                .WriteAttributeString("Y", "", tbuf(9))
                .WriteAttributeString("Z", "", tbuf(10))
                .WriteEndElement()              '</Center>
                .WriteStartElement("Distance")  '<Distance>の書き込み
                .WriteAttributeString("X", "", tbuf(11))
                .WriteAttributeString("Y", "", tbuf(12))
                .WriteAttributeString("Z", "", tbuf(13))
                .WriteEndElement()              '</Distance>

                ' 回転行列の書き込み
                For j As Integer = 14 To 22 Step 3    '<Rotation>の書き込み
                    ' The loop runs with j = 14, 17 and 20, giving three Rotation elements from
                    ' fields 14-16, 17-19 and 20-22.
                    .WriteStartElement("Rotation")
                    .WriteAttributeString("No", "", tbuf(j))
                    .WriteAttributeString("Axis", "", tbuf(j + 1))
                    .WriteAttributeString("Angle", "", tbuf(j + 2))
                    .WriteEndElement()                '</Rotation>
                Next

                .WriteEndElement()                '</PanelPoint>

            Next

        End With

    End Sub

    ' ***********************************************************************
    Public Sub WriteDieParts(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <DieParts>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer
        ' Code 7 is the 08_DieParts list. Its elements land inside the Construction element that
        ' WriteXmlFile opened. Each row needs 8 fields, with ObjName in field 7.
        Dim code As Integer = 7
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If
        ' The sort is the same whole-line text sort as in WriteDieCenter, so the Id field orders
        ' rows as text.
        grpAL(code).Sort()
        With writer
            ' <DieParts>の書き込み
            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                .WriteStartElement("DieParts")        '<DieParts>の書き込み
                .WriteAttributeString("Id", "", tbuf(1))
                .WriteAttributeString("Proc", "", tbuf(2))
                .WriteElementString("GrpName", tbuf(3))
                .WriteElementString("ObjName", tbuf(7))
                .WriteStartElement("Center")          '<Center>の書き込み
                .WriteAttributeString("X", "", tbuf(4))
                .WriteAttributeString("Y", "", tbuf(5))
                .WriteAttributeString("Z", "", tbuf(6))
                .WriteEndElement()                    '</Center>

                .WriteEndElement()                    '</DieParts>
            Next

        End With
    End Sub

    ' ***********************************************************************
    Public Sub WritePierce(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <Pierce>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer
        ' Code 8 is the 09_Pierce list. It is sorted as text and written under one Pierce element,
        ' and each row needs 14 fields.
        Dim code As Integer = 8
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If

        grpAL(code).Sort()
        With writer
            ' <Pierce>の書き込み
            .WriteStartElement("Pierce")
            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                .WriteStartElement("PierceProperty")  '<PierceProperty>の書き込み
                .WriteAttributeString("Id", "", tbuf(1))
                .WriteAttributeString("Proc", "", tbuf(2))
                .WriteElementString("GrpName", tbuf(3))
                .WriteElementString("ObjName", tbuf(13))
                .WriteStartElement("Center")          '<Center>の書き込み
                .WriteAttributeString("X", "", tbuf(4))
                .WriteAttributeString("Y", "", tbuf(5))
                .WriteAttributeString("Z", "", tbuf(6))
                .WriteEndElement()                    '</Center>
                ' PierceVct comes from fields 7 to 9 and ElpVct from fields 10 to 12. ObjName,
                ' written earlier, comes from field 13.
                .WriteStartElement("PierceVct")       '<PierceVct>の書き込み
                .WriteAttributeString("X", "", tbuf(7))
                .WriteAttributeString("Y", "", tbuf(8))
                .WriteAttributeString("Z", "", tbuf(9))
                .WriteEndElement()                    '</PierceVct>
                .WriteStartElement("ElpVct")          '<ElpVct>の書き込み
                .WriteAttributeString("X", "", tbuf(10))
                .WriteAttributeString("Y", "", tbuf(11))
                .WriteAttributeString("Z", "", tbuf(12))
                .WriteEndElement()                    '</ElpVct>

                .WriteEndElement()                    '</PierceProperty>
            Next
            ' </Pierce>
            .WriteEndElement()
        End With

    End Sub

    ' ***********************************************************************
    Public Sub WriteCamProperty(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <CamProperty>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer
        ' Code 9 is the 10_CamProperty list. It is sorted as text and wrapped in a Cam element,
        ' and each row needs 36 fields, indexes 0 to 35.
        Dim code As Integer = 9
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If

        grpAL(code).Sort()
        With writer
            ' <Cam>の書き込み
            .WriteStartElement("Cam")
            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分

                .WriteStartElement("CamProperty")  '<CamProperty>の書き込み
                .WriteAttributeString("Name", "", tbuf(1))
                .WriteAttributeString("Type", "", tbuf(2))
                .WriteAttributeString("Class", "", tbuf(3))
                .WriteAttributeString("Proc", "", tbuf(4))
                .WriteElementString("ProcessType", tbuf(5))
                ' Output order differs from field order. PressStroke (9), CamStroke (10) and
                ' CamAngle (14) come before Direction (11 to 13), and Value (6 to 8) comes after
                ' Force (16 and 17).
                .WriteElementString("PressStroke", tbuf(9))
                .WriteElementString("CamStroke", tbuf(10))
                .WriteElementString("CamAngle", tbuf(14))
                ' <Direction>の書き込み
                .WriteStartElement("Direction")
                .WriteAttributeString("X", "", tbuf(11))
                .WriteAttributeString("Y", "", tbuf(12))
                .WriteAttributeString("Z", "", tbuf(13))
                .WriteEndElement()
                .WriteElementString("Reverse", tbuf(15))
                ' <Force>の書き込み
                .WriteStartElement("Force")
                .WriteAttributeString("Process", "", tbuf(16))
                .WriteAttributeString("Restore", "", tbuf(17))
                .WriteEndElement()

                ' <Value>の書き込み
                .WriteStartElement("Value")
                .WriteAttributeString("X", "", tbuf(6))
                .WriteAttributeString("Y", "", tbuf(7))
                .WriteAttributeString("Z", "", tbuf(8))
                .WriteEndElement()

                .WriteElementString("Pad", tbuf(18))
                ' <Driver>の書き込み
                .WriteStartElement("Driver")
                ' Driver, Slider and Holder each take four consecutive fields as Fix, Vol, SpGr
                ' and Wgt: 19-22, 23-26 and 27-30.
                .WriteAttributeString("Fix", "", tbuf(19))
                .WriteAttributeString("Vol", "", tbuf(20))
                .WriteAttributeString("SpGr", "", tbuf(21))
                .WriteAttributeString("Wgt", "", tbuf(22))
                .WriteEndElement()
                ' <Slider>の書き込み
                .WriteStartElement("Slider")
                .WriteAttributeString("Fix", "", tbuf(23))
                .WriteAttributeString("Vol", "", tbuf(24))
                .WriteAttributeString("SpGr", "", tbuf(25))
                .WriteAttributeString("Wgt", "", tbuf(26))
                .WriteEndElement()
                ' <Holder>の書き込み
                .WriteStartElement("Holder")
                .WriteAttributeString("Fix", "", tbuf(27))
                .WriteAttributeString("Vol", "", tbuf(28))
                .WriteAttributeString("SpGr", "", tbuf(29))
                .WriteAttributeString("Wgt", "", tbuf(30))
                .WriteEndElement()

                ' <Size>の書き込み
                .WriteStartElement("Size")
                .WriteAttributeString("H", "", tbuf(31))
                .WriteAttributeString("W", "", tbuf(32))
                .WriteAttributeString("D", "", tbuf(33))
                .WriteEndElement()

                ' SketchFile and ObjName are the last two fields, 34 and 35. Size before them uses
                ' fields 31 to 33 as H, W and D.
                .WriteElementString("SketchFile", tbuf(34))
                .WriteElementString("ObjName", tbuf(35))

                .WriteEndElement()                    '</CamProperty>
            Next
            ' </Cam>
            .WriteEndElement()
        End With

    End Sub

    ' ***********************************************************************
    Public Sub WriteHoleInf(ByVal writer As XmlTextWriter)
        ' -------------------------------------------------------------------
        '   機能      : <HoleProcessing>の書き込み
        '   返り値    : なし
        '   備考      :
        '
        ' -------------------------------------------------------------------

        Dim buf As String, tbuf() As String
        Dim icnt As Integer
        ' Code Ngrp is the slot filled by 11_Hole rows. They are sorted as text and written inside
        ' HoleProcessing, and each row needs 17 fields, indexes 0 to 16.
        Dim code As Integer = Ngrp
        ' ***********************************************************************
        If IsNothing(grpAL(code)) = True Then
            Exit Sub
        End If

        grpAL(code).Sort()
        With writer
            ' <HoleProcessing>の書き込み
            .WriteStartElement("HoleProcessing")
            For icnt = 0 To grpAL(code).Count() - 1
                buf = grpAL(code).Item(icnt).ToString
                tbuf = Split(buf, ",")            '1行分
                ' The Hole attributes No, Proc, Division and Rad come from fields 1 to 4, ahead of
                ' the Name element from field 5.
                .WriteStartElement("Hole")        '<Hole>の書き込み
                .WriteAttributeString("No", "", tbuf(1))
                .WriteAttributeString("Proc", "", tbuf(2))
                .WriteAttributeString("Division", "", tbuf(3))
                .WriteAttributeString("Rad", "", tbuf(4))

                .WriteElementString("Name", tbuf(5))
                ' <Normal>の書き込み
                .WriteStartElement("Normal")
                .WriteAttributeString("X", "", tbuf(6))
                .WriteAttributeString("Y", "", tbuf(7))
                .WriteAttributeString("Z", "", tbuf(8))
                .WriteEndElement()        '</Normal>
                ' <Gravity>の書き込み
                .WriteStartElement("Gravity")
                .WriteAttributeString("X", "", tbuf(9))
                .WriteAttributeString("Y", "", tbuf(10))
                .WriteAttributeString("Z", "", tbuf(11))
                .WriteEndElement()                '</Gravity>

                .WriteElementString("Allowance", tbuf(12))
                .WriteElementString("ManageNo", tbuf(13))
                ' <Check>の書き込み
                .WriteStartElement("Check")
                ' Easy and Detail come from fields 14 and 15. ObjName after Check uses the last
                ' field, 16.
                .WriteAttributeString("Easy", "", tbuf(14))
                .WriteAttributeString("Detail", "", tbuf(15))
                .WriteEndElement()                '</Check>

                .WriteElementString("ObjName", tbuf(16))
                .WriteEndElement()        '</Hole>
            Next
            ' </HoleProcessing>
            .WriteEndElement()
        End With
    End Sub

#End Region
End Module
