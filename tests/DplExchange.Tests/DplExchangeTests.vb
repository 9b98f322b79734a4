Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports Xunit

' Main keeps its lists in module state and works in the working folder, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' ***********************************************************************
'   Each test starts DplExchange.Main as the command line does, in a new working folder laid out
'   as drive D: D:/CRESTAM/KPKG/WORK/XSL/DplFormat.xsl is there, the export only where a test
'   writes it, and the output folder out/ is empty.
' ***********************************************************************
Public Class DplExchangeTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, and xUnit builds a new
    ''' instance for every test, so no test sees another's files.
    ''' </summary>
    Private ReadOnly workDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The current directory and console writer are process-wide, so both are saved here for
    ''' Dispose to put back before the next test runs.
    ''' </summary>
    Private ReadOnly startDir As String = Directory.GetCurrentDirectory()
    Private ReadOnly startOut As TextWriter = Console.Out
    Private ReadOnly output As New StringWriter()
    ''' <summary>
    ''' This is the folder Main reads the export and DplFormat.xsl from when given the drive
    ''' argument "D". WriteExport and CopyStubExport both place DPLTMPFILE.csv here.
    ''' </summary>
    Private ReadOnly cadWork As String = Path.Combine("D:", "CRESTAM", "KPKG", "WORK")

    Public Sub New()
        ' Only the XSL folder and out/ are created; the export is left absent so the missing-input
        ' test can run without removing anything.
        Directory.CreateDirectory(Path.Combine(workDir, cadWork, "XSL"))
        Directory.CreateDirectory(Path.Combine(workDir, "out"))
        ' The stylesheet is taken from the test build output, so every test converts with the same
        ' DplFormat.xsl.
        File.Copy(Path.Combine(AppContext.BaseDirectory, "DplFormat.xsl"),
                  Path.Combine(workDir, cadWork, "XSL", "DplFormat.xsl"))
        ' From here on, relative paths such as "out/plan.xml" and cadWork resolve inside workDir,
        ' both in Main and in the assertions.
        Directory.SetCurrentDirectory(workDir)
        ' Everything Main prints goes into output, where tests search it for messages.
        Console.SetOut(output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Console and directory are restored first, so workDir is no longer the current directory
        ' when it is deleted.
        Console.SetOut(startOut)
        Directory.SetCurrentDirectory(startDir)
        Directory.Delete(workDir, True)
    End Sub

    Private Sub WriteExport(ParamArray lines() As String)
        ' Each argument becomes one CSV row, and a row's first field names its group.
        File.WriteAllLines(Path.Combine(cadWork, "DPLTMPFILE.csv"), lines)
    End Sub

    Private Sub CopyStubExport()
        ' A fixed sample export copied from the test build output, used where the tests only need
        ' valid data.
        File.Copy(Path.Combine(AppContext.BaseDirectory, "DPLTMPFILE.csv"), Path.Combine(cadWork, "DPLTMPFILE.csv"))
    End Sub

    Private Function RunToXml() As XmlDocument
        ' The arguments are the drive followed by the output path, which is relative here and so
        ' lands in workDir/out.
        DplExchange.Main({"D", "out/plan.xml"})
        Dim doc As New XmlDocument()
        doc.Load("out/plan.xml")
        Return doc
    End Function

    ' The text of every node that the path selects, joined with "|".
    Private Shared Function Values(doc As XmlDocument, xpath As String) As String
        ' Every path is taken from the document root. Cast is needed because XmlNodeList is not
        ' generic, and no matching node gives the empty string.
        Return String.Join("|", doc.SelectNodes("/ProcessLayoutPlan/" & xpath).Cast(Of XmlNode)().Select(Function(n) n.InnerText))
    End Function

    <Fact>
    Public Sub Usage_FewerThanTwoArguments_PrintsUsageAndWritesNothing()
        ' The export is present, so the usage text is the only reason nothing is written.
        CopyStubExport()
        DplExchange.Main({"D"})
        Assert.Equal("Usage : " & vbLf & vbTab & "DplExchange [Drive] [XmlFilePath]" & vbLf & vbTab & "In file do not instruction." & vbLf,
                     output.ToString().Replace(vbCr, ""))
        Assert.Empty(Directory.GetFileSystemEntries("out"))
    End Sub

    <Fact>
    Public Sub MissingInput_PrintsMessageAndWritesNothing()
        ' No export was written, so the input is missing.
        DplExchange.Main({"D", "out/plan.xml"})
        Assert.Contains("入力ファイルがありません", output.ToString())
        Assert.Empty(Directory.GetFileSystemEntries("out"))
    End Sub

    <Fact>
    Public Sub Convert_StubExport_PutsEveryGroupInItsPlace_SortedGroupsInTextOrder()
        CopyStubExport()
        Dim doc = RunToXml()
        Assert.Equal("2", Values(doc, "LineProduct/Quantity"))
        ' SelectNodes returns nodes in document order, so every joined string below also checks
        ' the order Main wrote them in.
        Assert.Equal("1|2|3", Values(doc, "LineProduct/Figure/@No"))
        Assert.Equal("FIG-OUTER|FIG-INNER|フロントフェンダー", Values(doc, "LineProduct/Figure/@ObjName"))
        Assert.Equal("PRESS-A|PRESS-B", Values(doc, "PressMachine/Press/Name"))
        Assert.Equal("PressModelA|PressModelB", Values(doc, "PressMachine/Press/Model"))
        Assert.Equal("0|90|45", Values(doc, "Examination/Direction/Coordinate/Rotation/@Angle"))
        Assert.Equal("7", Values(doc, "Position/StartPoint/Gravity/@Z"))
        Assert.Equal("STAGE-1", Values(doc, "Position/StageCenter/@ObjName"))
        Assert.Equal("PANEL-1", Values(doc, "Position/PanelPoint/@ObjName"))
        ' Text order: the rows with Id 10 come before those with Id 2.
        Assert.Equal("DIECENTER-10|DIECENTER-2", Values(doc, "Position/DieCenter/ObjName"))
        Assert.Equal("DIEPARTS-10|DIEPARTS-2", Values(doc, "PlacementParts/Construction/DieParts/ObjName"))
        Assert.Equal("PIERCE-10|PIERCE-2", Values(doc, "PlacementParts/Pierce/PierceProperty/ObjName"))
        Assert.Equal("CAM-OBJ-10|CAM-OBJ-2", Values(doc, "PlacementParts/Cam/CamProperty/ObjName"))
        Assert.Equal("HOLE-OBJ-10|HOLE-OBJ-2", Values(doc, "ProcessingParts/HoleProcessing/Hole/ObjName"))
    End Sub

    <Fact>
    Public Sub Convert_OnlyTheFirstFieldIsTheTag()
        ' The NOTE row has "02_Press" only as its second field. Only the third row becomes a
        ' Press, so a single Id, P1, is expected.
        WriteExport("01_Line,1,0,0",
                    "NOTE,02_Press,P9,Plant,NOTED,X+,1,0,0,1,1,1,1,1,1,1,1,path,file,model",
                    "02_Press,P1,Plant,PRESS-1,X+,1,0,0,1,1,1,1,1,1,1,1,path,file,model")
        Dim doc = RunToXml()
        Assert.Equal("P1", Values(doc, "PressMachine/Press/@Id"))
        ' A figure count of 0 writes no Figure.
        Assert.Equal("", Values(doc, "LineProduct/Figure"))
    End Sub

    <Fact>
    Public Sub PanelPointShortRow_EndsTheGroupAndTheRestIsStillWritten()
        ' {0} fills the second field. Rows 1 and 3 get a trailing ObjName field and row 2 does
        ' not.
        Dim row = "07_PanelPoint,{0},OP10,GRP,1,0,0,0,1,1,1,1,1,1,1,X,0,2,Y,0,3,Z,0"
        WriteExport("01_Line,1,0,0",
                    String.Format(row, 1) & ",PANEL-1",
                    String.Format(row, 2),
                    String.Format(row, 3) & ",PANEL-3",
                    "11_Hole,1,OP10,PIERCE,5,HOLE-1,0,0,1,0,0,0,0.1,M-1,1,0,HOLE-OBJ-1")
        Dim doc = RunToXml()
        ' Row 2's missing field prints this message, so PANEL-3 after it is not written, yet the
        ' Hole group and the stylesheet still are.
        Assert.Contains("パネルポイントデータのフィールドが足りない", output.ToString())
        Assert.Equal("PANEL-1", Values(doc, "Position/PanelPoint/@ObjName"))
        Assert.Equal("HOLE-OBJ-1", Values(doc, "ProcessingParts/HoleProcessing/Hole/ObjName"))
        Assert.True(File.Exists("out/plan.xsl"))
    End Sub

    <Fact>
    Public Sub Stylesheet_CopiedBesideTheXml_ShowsTheDataAsHtml()
        CopyStubExport()
        ' A leftover file shows that Main replaces the stylesheet instead of keeping it or
        ' failing.
        File.WriteAllText("out/plan.xsl", "an earlier run's stylesheet")
        Dim doc = RunToXml()
        ' The href holds only the file name, so a viewer loads the stylesheet from the folder that
        ' holds the XML.
        Assert.Equal("type='text/xsl' href='plan.xsl'", doc.SelectSingleNode("/processing-instruction('xml-stylesheet')").Value)
        Assert.Equal(File.ReadAllBytes(Path.Combine(cadWork, "XSL", "DplFormat.xsl")), File.ReadAllBytes("out/plan.xsl"))

        ' Running the copied stylesheet on the written XML shows that the two fit, including the
        ' non-ASCII figure name.
        Dim xslt As New XslCompiledTransform()
        xslt.Load("out/plan.xsl")
        Dim html As New StringWriter()
        xslt.Transform("out/plan.xml", Nothing, html)
        Assert.StartsWith("<html>", html.ToString())
        For Each value In {"PRESS-A", "PRESS-B", "HOLE-OBJ-10", "HOLE-OBJ-2", "フロントフェンダー"}
            Assert.Contains(value, html.ToString())
        Next

        ' An output named without a folder is written to the working folder, and so is its stylesheet.
        DplExchange.Main({"D", "plan.xml"})
        Assert.True(File.Exists("plan.xsl"))
    End Sub

End Class
