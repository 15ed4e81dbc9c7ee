Imports System.IO
Imports Xunit

' ModBaskSt keeps its connection and idPlay in module fields, so all of its tests stay in this
' one class, which xunit runs one test at a time. Each test starts as a new process would.
Public Class ModBaskStTests
    Implements IDisposable

    Private Const Game As String =
        "<?xml version=""1.0"" encoding=""UTF-8""?>
<bbgame>
  <venue gameid=""G1"" visname=""Köln"" homename=""Düren"" date=""12/16/2026"" location=""Halle"" time=""19:00"">
    <officials text=""Jürgen Müller""/>
  </venue>
  <team vh=""V"" name=""Köln"">
    <linescore line=""20,22"" score=""42""/>
    <totals><stats fgm=""15"" tp=""42""/><special vh=""V"" leads=""1""/></totals>
    <player uni=""4"" code=""a"" name=""Böhm""><stats tp=""12""/></player>
    <player uni=""7"" code=""b"" name=""Weiß""><stats tp=""30""/></player>
  </team>
  <team vh=""H"" name=""Düren"">
    <linescore line=""25,25"" score=""50""/>
    <totals><stats fgm=""20"" tp=""50""/><special vh=""H"" ties=""2""/></totals>
    <player uni=""10"" name=""Schön""><stats tp=""20""/></player>
    <player uni=""11"" name=""Özil""><stats tp=""30""/></player>
  </team>
  <plays>
    <play id=""p1"" period=""1"" clock=""09:50"" action=""GOOD""/>
    <play id=""p2"" period=""1"" clock=""09:40"" action=""MISS""/>
    <play id=""p3"" period=""2"" clock=""09:30"" action=""FOUL""/>
  </plays>
</bbgame>"

    ''' <summary>
    ''' xunit builds a new instance of this class for each test, so each test gets its own temporary
    ''' directory and database path.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateTempSubdirectory("WinStBask").FullName
    Private ReadOnly db As String = IO.Path.Combine(dir, "game.mdb")

    ''' <summary>
    ''' Resets the module state the previous test left behind, then runs teamInfo.sql from the test
    ''' output directory on a separate connection, so the shared ModBaskSt.conn is still closed when
    ''' each test begins.
    ''' </summary>
    Public Sub New()
        ModBaskSt.conn.Close()
        ModBaskSt.idPlay = 0
        Using conn As New System.Data.Odbc.OdbcConnection(ConnectionString())
            conn.Open()
            Using comm As New System.Data.Odbc.OdbcCommand(File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "teamInfo.sql")), conn)
                comm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The shared connection is closed first so that the database file is released before the
    ''' directory is deleted recursively.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ModBaskSt.conn.Close()
        Directory.Delete(dir, True)
    End Sub

    Private Function ConnectionString() As String
        Return "Driver={Microsoft Access Driver (*.mdb)};Dbq=" & db & ";"
    End Function

    ''' <summary>
    ''' A new GUID name for each call keeps two loads in one test from writing over each other's
    ''' XML.
    ''' </summary>
    Private Function WriteXml(ByVal text As String) As String
        Dim xml_Path As String = IO.Path.Combine(dir, Guid.NewGuid().ToString() & ".xml")
        File.WriteAllText(xml_Path, text)
        Return xml_Path
    End Function

    ' Every row of teamInfo as "tag|valor|type|team|primaryK|idplay", in insertion order.
    Private Function Rows() As List(Of String)
        Dim result As New List(Of String)
        Using conn As New System.Data.Odbc.OdbcConnection(ConnectionString())
            conn.Open()
            Using reader = New System.Data.Odbc.OdbcCommand("SELECT tag, valor, type, team, primaryK, idplay FROM teamInfo ORDER BY rowid", conn).ExecuteReader()
                While reader.Read()
                    ' A null column gives DBNull, whose ToString is empty, so unset columns appear
                    ' as empty fields, as in "gameId|G1||||0".
                    result.Add(String.Join("|", Enumerable.Range(0, 6).Select(Function(i) reader.GetValue(i).ToString())))
                End While
            End Using
        End Using
        Return result
    End Function

    <Fact>
    Public Sub Main_RewritesTheXmlThenLoadsIt()
        Dim xml_Path As String = WriteXml(Game)
        ModBaskSt.Main(New String() {db, xml_Path})
        ' Main rewrites the file in place, replacing only the umlauts that Game contains. The
        ' expected row "Bohm" shows that the load reads the rewritten text.
        Assert.Equal(Game.Replace("ö", "o").Replace("ü", "u").Replace("Ö", "O"), File.ReadAllText(xml_Path))
        Dim all As List(Of String) = Rows()
        Assert.Contains("name|Bohm|player|V|4|0", all)
        Assert.Contains("officials|Jurgen Muller||||0", all)
    End Sub

    <Fact>
    Public Sub ChangeXML_MapsUmlautsAndTruncates()
        ' The umlaut pairs map to their plain letters, while ß and the space stay as they are.
        Dim xml_Path As String = WriteXml("<a n=""äÄëËïÏöÖüÜ ß""/>")
        ModBaskSt.ChangeXML(xml_Path)
        Assert.Equal("<a n=""aAeEiIoOuU ß""/>", File.ReadAllText(xml_Path))
    End Sub

    <Fact>
    Public Sub StLoad_WritesEveryValueOfTheGame()
        ' In the expected rows, venue values have empty type and team. Player values other than
        ' uni carry the player's uni in primaryK. Each play gets the next idplay (1, 2, 3), and
        ' its values carry the play id in primaryK.
        Assert.Equal("OK", ModBaskSt.st_Load(db, WriteXml(Game)))
        Dim all As List(Of String) = Rows()
        For Each row As String In {"gameId|G1||||0", "visname|Köln||||0", "homename|Düren||||0", "fecha|12/16/2026||||0",
                                   "location|Halle||||0", "time|19:00||||0", "officials|Jürgen Müller||||0",
                                   "teamVh|V||||0", "teamName|Köln|team|V||0", "scoreLine|20,22|linescore|V||0", "score|42|linescore|V||0",
                                   "fgm|15|totals|V||0", "tp|42|totals|V||0", "vh|V|totals|V||0", "leads|1|totals|V||0",
                                   "uni|4|player|V||0", "code|a|player|V|4|0", "name|Böhm|player|V|4|0", "tp|12|player|V|4|0",
                                   "uni|7|player|V||0", "tp|30|player|V|7|0",
                                   "teamVh|H||||0", "ties|2|totals|H||0", "uni|11|player|H||0", "name|Özil|player|H|11|0", "tp|30|player|H|11|0",
                                   "id|p1|plays|||1", "period|1|plays||p1|1", "clock|09:50|plays||p1|1", "action|GOOD|plays||p1|1",
                                   "id|p2|plays|||2", "action|MISS|plays||p2|2", "id|p3|plays|||3", "action|FOUL|plays||p3|3"}
            Assert.Contains(row, all)
        Next
        ' 49 is 7 venue rows, 16 for team V (8 team values plus 4 per player), 14 for team H (8
        ' plus 3 per player, which have no code) and 12 for the plays (4 each).
        Assert.Equal(49, all.Count)
    End Sub

    <Fact>
    Public Sub StLoad_ReplacesTheRowsOfTheLastLoadAndSkipsAbsentAttributes()
        ModBaskSt.st_Load(db, WriteXml(Game))
        ModBaskSt.idPlay = 0 ' as a second run of the program starts
        ' This game has no other attributes, and no rows appear for absent ones. The rows of the
        ' first load are gone, so each load replaces what the last one wrote.
        ModBaskSt.st_Load(db, WriteXml("<bbgame><venue gameid=""G2""><officials text=""Ref""/></venue></bbgame>"))
        ' The array and the list are compared as ordered sequences, so insertion order matters
        ' here.
        Assert.Equal({"gameId|G2||||0", "officials|Ref||||0"}, Rows())
    End Sub

    <Fact>
    Public Sub StLoad_WithoutOfficialsThrows()
        ' A venue without an officials element ends the load with a NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Function() ModBaskSt.st_Load(db, WriteXml("<bbgame><venue gameid=""G3""/></bbgame>")))
    End Sub

    <Fact>
    Public Sub RecDat_WritesOneRowInColumnOrder()
        ' recDat writes through the module connection, which the constructor left closed, so the
        ' test opens it itself.
        ModBaskSt.conn.ConnectionString = ConnectionString()
        ModBaskSt.conn.Open()
        ModBaskSt.idPlay = 5
        ' The arguments go in the order value, tag, table, type, team, primaryK. The current
        ' idPlay, 5 here, fills the last column.
        ModBaskSt.recDat("12", "tp", "teamInfo", "player", "V", "4")
        Assert.Equal({"tp|12|player|V|4|5"}, Rows())
    End Sub

    <Fact>
    Public Sub RecDat_EmptyValueOrOtherTableWritesNothing()
        ModBaskSt.conn.ConnectionString = ConnectionString()
        ModBaskSt.conn.Open()
        ' An empty value writes no row. A table name other than teamInfo also writes no row.
        ModBaskSt.recDat("", "tp", "teamInfo")
        ModBaskSt.recDat("12", "tp", "players")
        Assert.Empty(Rows())
    End Sub
End Class
