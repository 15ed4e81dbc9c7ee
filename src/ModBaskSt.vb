' Loads a basketball game XML file into the teamInfo table of an Access database as tag/value
' rows. Main first rewrites the XML file in place through ChangeXML, which replaces diaeresis
' vowels with plain ones. It then calls st_Load, which opens the shared connection, empties
' teamInfo and walks the document with XPath. Each attribute read is passed to recDat, which
' inserts one row per non-empty value over the open module-level connection and stamps it with the
' current idPlay. Rows are written in document order: venue data, then each team with its players,
' then the plays.
Imports System.Xml.XPath

Module ModBaskSt
    ''' <summary>
    ''' Shared by st_Load and recDat. st_Load opens it before the first recDat call and closes it
    ''' after the last, so recDat works only inside that window.
    ''' </summary>
    Public conn As New System.Data.Odbc.OdbcConnection
    Public path As String
    ''' <summary>
    ''' Written into the idplay column of every row. It stays at its default 0 for venue, team and
    ''' player rows. It is incremented once per play before that play's rows, so the first play's
    ''' rows carry 1 and the second's 2. Nothing here resets it, so a second st_Load in the same
    ''' process would continue counting.
    ''' </summary>
    Public idPlay As Long

    ''' <summary>
    ''' args(0) is the Access database path and args(1) the XML path, and fewer than two arguments
    ''' raise IndexOutOfRangeException. ChangeXML must run first, since st_Load reads the file from
    ''' disk and sees only the rewritten text.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        ChangeXML(args(1))
        st_Load(args(0), args(1))
    End Sub
    ''' <summary>
    ''' Inserts one tag/value row into teamInfo. Nothing is written when value is empty, which is
    ''' what GetAttribute returns for a missing attribute, so absent attributes leave no row. Any
    ''' table_name other than teamInfo is ignored without error. type, team and primaryK default to
    ''' empty strings, so calls that omit them store empty strings.
    ''' </summary>
    Public Sub recDat(ByVal value As String, ByVal name As String, ByVal table_name As String, Optional ByVal type As String = "", Optional ByVal team As String = "", Optional ByVal primaryK As String = "")
        Dim cad_Insert As String = String.Empty
        If value <> String.Empty Then
            If table_name = "teamInfo" Then
                ' ODBC binds the ? placeholders by position, not by the @ names given below, so
                ' the AddWithValue calls must stay in the same order as the column list.
                cad_Insert = "INSERT INTO " & table_name & "(tag, valor, type, team, primaryK, idplay) VALUES (?, ?, ?, ?, ?, ?)"

                Dim comm_Insert As New System.Data.Odbc.OdbcCommand(cad_Insert, conn)
                comm_Insert.Parameters.AddWithValue("@tag", name)
                comm_Insert.Parameters.AddWithValue("@valor", value)
                comm_Insert.Parameters.AddWithValue("@type", type)
                comm_Insert.Parameters.AddWithValue("@team", team)
                comm_Insert.Parameters.AddWithValue("@primaryK", primaryK)
                ' idPlay is read at call time, so the row gets whatever play count st_Load has
                ' reached.
                comm_Insert.Parameters.AddWithValue("@idplay", idPlay)
                comm_Insert.ExecuteNonQuery()
                comm_Insert.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the connection, clears teamInfo, then reads the XML in three passes: venue attributes,
    ''' a loop over teams with a nested loop over each team's players, and a loop over plays. Team
    ''' rows carry the team's vh value in the team column, player rows add the player's uni as
    ''' primaryK, and play rows use the play id as primaryK. Returns "OK" once all rows are written
    ''' and the connection is closed.
    ''' </summary>
    Public Function st_Load(ByVal db_Path As String, ByVal xml_Path As String) As String
        conn.ConnectionString = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" & db_Path & ";"
        conn.Open()
        ' Every existing row is deleted, so the table holds only the game being loaded, and a
        ' second load replaces the first rather than adding to it.
        Dim com As New System.Data.Odbc.OdbcCommand("Delete FROM teamInfo")
        com.Connection = conn
        com.ExecuteNonQuery()
        com.Dispose()
        Dim tmp_officials As String
        Dim tmp_fecha As String
        Dim tmp_gameId As String
        Dim tmp_visname As String
        Dim tmp_homename As String
        Dim tmp_location As String
        Dim tmp_time As String
        Dim tmp_leads As String
        Dim tmp_scoreLine As String
        Dim tmp_score As String
        Dim tmp_fgm As String
        Dim tmp_fga As String
        Dim tmp_fgm3 As String
        Dim tmp_fga3 As String
        Dim tmp_ftm As String
        Dim tmp_fta As String
        Dim tmp_tp As String
        Dim tmp_blk As String 'tapones realizados
        Dim tmp_stl As String
        Dim tmp_ast As String
        Dim tmp_min As String
        Dim tmp_oreb As String
        Dim tmp_dreb As String
        Dim tmp_treb As String
        Dim tmp_pf As String
        Dim tmp_tf As String
        Dim tmp_to As String
        Dim tmp_deadball As String
        Dim tmp_vh As String
        Dim tmp_pts_to As String
        Dim tmp_pts_ch2 As String
        Dim tmp_pts_bench As String
        Dim tmp_ties As String
        Dim tmp_playerUni As String
        'player properties
        Dim tmp_code As String
        Dim tmp_name As String
        Dim tmp_gp As String
        Dim tmp_checkname As String
        Dim tmp_gs As String
        Dim tmp_pos As String
        Dim tmp_oncourt As String
        Dim tmp_team_Name As String
        Dim tmp_team_vh As String
        Dim tmp_id As String
        Dim tmp_period As String
        Dim tmp_time_total As String
        Dim tmp_time_reloj As String
        Dim tmp_action As String
        Dim tmp_team As XPathNodeIterator
        Dim tmp_player As XPathNodeIterator
        Dim tmp_Plays_iter As XPathNodeIterator
        'Abre el documento xml
        Dim xml_doc As XPathDocument = New XPathDocument(xml_Path)
        'Crea un navegador para el documento xml creado-abierto
        Dim nav_xml As XPathNavigator = xml_doc.CreateNavigator
        'Apunta al primer nodo y almacena su valor
        tmp_gameId = nav_xml.SelectSingleNode("/bbgame/venue").GetAttribute("gameid", "")
        ' Venue rows leave type, team and primaryK empty. SelectSingleNode returns Nothing when
        ' /bbgame/venue is absent, so such a document stops the load with a NullReferenceException
        ' before any row is inserted.
        recDat(tmp_gameId, "gameId", "teamInfo")

        tmp_visname = nav_xml.SelectSingleNode("/bbgame/venue").GetAttribute("visname", "")
        recDat(tmp_visname, "visname", "teamInfo")
        tmp_homename = nav_xml.SelectSingleNode("/bbgame/venue").GetAttribute("homename", "")
        recDat(tmp_homename, "homename", "teamInfo")
        tmp_fecha = nav_xml.SelectSingleNode("/bbgame/venue").GetAttribute("date", "")
        ' The date attribute is stored under the tag fecha, so readers of the table must look for
        ' that tag rather than date.
        recDat(tmp_fecha, "fecha", "teamInfo")

        'Almacena dos valores más del primer nodo
        tmp_location = nav_xml.SelectSingleNode("/bbgame/venue").GetAttribute("location", "")
        recDat(tmp_location, "location", "teamInfo")
        tmp_time = nav_xml.SelectSingleNode("/bbgame/venue").GetAttribute("time", "")
        recDat(tmp_time, "time", "teamInfo")

        ' The officials value comes from a text attribute of the officials element, not from the
        ' element's inner text.
        tmp_officials = nav_xml.SelectSingleNode("/bbgame/venue/officials").GetAttribute("text", "")
        recDat(tmp_officials, "officials", "teamInfo")

        tmp_team = nav_xml.Select("/bbgame/team")
        While tmp_team.MoveNext
            ' The player iterator is taken from the team element before the navigator is moved
            ' below, and it covers every player element at any depth under this team.
            tmp_player = tmp_team.Current.SelectDescendants("player", "", True)
            tmp_team_vh = tmp_team.Current.GetAttribute("vh", "")
            ' The teamVh row is stored without type or team. Each later row for this team puts the
            ' vh value in the team column, which is what separates the two teams' rows.
            recDat(tmp_team_vh, "teamVh", "teamInfo")
            tmp_team_Name = tmp_team.Current.GetAttribute("name", "")
            recDat(tmp_team_Name, "teamName", "teamInfo", "team", tmp_team_vh)
            ' From here the code relies on element order, not names. The first child of team is
            ' read as the line score and its next sibling as the totals element. Reordering the
            ' XML children would store attributes under the wrong headings, and a failed move
            ' leaves the navigator where it was.
            tmp_team.Current.MoveToFirstChild()
            'Linescore
            tmp_scoreLine = tmp_team.Current.GetAttribute("line", "")
            recDat(tmp_scoreLine, "scoreLine", "teamInfo", "linescore", tmp_team_vh)
            tmp_score = tmp_team.Current.GetAttribute("score", "")
            recDat(tmp_score, "score", "teamInfo", "linescore", tmp_team_vh)
            ' Moves to the sibling after the line score, which is read as the totals element.
            tmp_team.Current.MoveToNext()
            'Totals section----
            tmp_team.Current.MoveToFirstChild()
            ' The navigator is now one level deeper, on the first child of totals, whose
            ' attributes hold the counting statistics.
            tmp_fgm = tmp_team.Current.GetAttribute("fgm", "")
            recDat(tmp_fgm, "fgm", "teamInfo", "totals", tmp_team_vh)
            tmp_fga = tmp_team.Current.GetAttribute("fga", "")
            recDat(tmp_fga, "fga", "teamInfo", "totals", tmp_team_vh)
            tmp_fgm3 = tmp_team.Current.GetAttribute("fgm3", "")
            recDat(tmp_fgm3, "fgm3", "teamInfo", "totals", tmp_team_vh)
            tmp_fga3 = tmp_team.Current.GetAttribute("fga3", "")
            recDat(tmp_fga3, "fga3", "teamInfo", "totals", tmp_team_vh)
            tmp_ftm = tmp_team.Current.GetAttribute("ftm", "")
            recDat(tmp_ftm, "ftm", "teamInfo", "totals", tmp_team_vh)
            tmp_fta = tmp_team.Current.GetAttribute("fta", "")
            recDat(tmp_fta, "fta", "teamInfo", "totals", tmp_team_vh)
            tmp_tp = tmp_team.Current.GetAttribute("tp", "")
            recDat(tmp_tp, "tp", "teamInfo", "totals", tmp_team_vh)
            tmp_blk = tmp_team.Current.GetAttribute("blk", "")
            recDat(tmp_blk, "blk", "teamInfo", "totals", tmp_team_vh)
            tmp_stl = tmp_team.Current.GetAttribute("stl", "")
            recDat(tmp_stl, "stl", "teamInfo", "totals", tmp_team_vh)
            tmp_ast = tmp_team.Current.GetAttribute("ast", "")
            recDat(tmp_ast, "ast", "teamInfo", "totals", tmp_team_vh)
            tmp_min = tmp_team.Current.GetAttribute("min", "")
            recDat(tmp_min, "min", "teamInfo", "totals", tmp_team_vh)
            tmp_oreb = tmp_team.Current.GetAttribute("oreb", "")
            recDat(tmp_oreb, "oreb", "teamInfo", "totals", tmp_team_vh)
            tmp_dreb = tmp_team.Current.GetAttribute("dreb", "")
            recDat(tmp_dreb, "dreb", "teamInfo", "totals", tmp_team_vh)
            tmp_treb = tmp_team.Current.GetAttribute("treb", "")
            recDat(tmp_treb, "treb", "teamInfo", "totals", tmp_team_vh)
            tmp_pf = tmp_team.Current.GetAttribute("pf", "")
            recDat(tmp_pf, "pf", "teamInfo", "totals", tmp_team_vh)
            tmp_tf = tmp_team.Current.GetAttribute("tf", "")
            recDat(tmp_tf, "tf", "teamInfo", "totals", tmp_team_vh)
            tmp_to = tmp_team.Current.GetAttribute("to", "")
            recDat(tmp_to, "to", "teamInfo", "totals", tmp_team_vh)
            tmp_deadball = tmp_team.Current.GetAttribute("deadball", "")
            recDat(tmp_deadball, "deadball", "teamInfo", "totals", tmp_team_vh)
            ' Steps to the next sibling of that child. Its attributes, vh through leads, are still
            ' tagged totals.
            tmp_team.Current.MoveToNext()
            tmp_vh = tmp_team.Current.GetAttribute("vh", "")
            recDat(tmp_vh, "vh", "teamInfo", "totals", tmp_team_vh)
            tmp_pts_to = tmp_team.Current.GetAttribute("pts_to", "")
            recDat(tmp_pts_to, "pts_to", "teamInfo", "totals", tmp_team_vh)
            tmp_pts_ch2 = tmp_team.Current.GetAttribute("pts_ch2", "")
            recDat(tmp_pts_ch2, "pts_ch2", "teamInfo", "totals", tmp_team_vh)
            tmp_pts_bench = tmp_team.Current.GetAttribute("pts_bench", "")
            recDat(tmp_pts_bench, "pts_bench", "teamInfo", "totals", tmp_team_vh)
            tmp_ties = tmp_team.Current.GetAttribute("ties", "")
            recDat(tmp_ties, "ties", "teamInfo", "totals", tmp_team_vh)
            tmp_leads = tmp_team.Current.GetAttribute("leads", "")
            recDat(tmp_leads, "leads", "teamInfo", "totals", tmp_team_vh)

            While tmp_player.MoveNext
                tmp_playerUni = tmp_player.Current.GetAttribute("uni", "")
                ' The uni row itself has no primaryK, and every following row for this player uses
                ' uni as primaryK. Two players on one team with the same uni would therefore share
                ' one key.
                recDat(tmp_playerUni, "uni", "teamInfo", "player", tmp_team_vh)
                tmp_code = tmp_player.Current.GetAttribute("code", "")
                recDat(tmp_code, "code", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_name = tmp_player.Current.GetAttribute("name", "")
                recDat(tmp_name, "name", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_checkname = tmp_player.Current.GetAttribute("checkname", "")
                recDat(tmp_checkname, "checkname", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_gp = tmp_player.Current.GetAttribute("gp", "")
                recDat(tmp_gp, "gp", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_gs = tmp_player.Current.GetAttribute("gs", "")
                recDat(tmp_gs, "gs", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_pos = tmp_player.Current.GetAttribute("pos", "")
                recDat(tmp_pos, "pos", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_oncourt = tmp_player.Current.GetAttribute("oncourt", "")
                recDat(tmp_oncourt, "oncourt", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                ' The first child of the player element is read as that player's statistics,
                ' tagged player rather than totals.
                tmp_player.Current.MoveToFirstChild()
                'Totals section----
                tmp_fgm = tmp_player.Current.GetAttribute("fgm", "")
                recDat(tmp_fgm, "fgm", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_fga = tmp_player.Current.GetAttribute("fga", "")
                recDat(tmp_fga, "fga", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_fgm3 = tmp_player.Current.GetAttribute("fgm3", "")
                recDat(tmp_fgm3, "fgm3", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_fga3 = tmp_player.Current.GetAttribute("fga3", "")
                recDat(tmp_fga3, "fga3", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_ftm = tmp_player.Current.GetAttribute("ftm", "")
                recDat(tmp_ftm, "ftm", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_fta = tmp_player.Current.GetAttribute("fta", "")
                recDat(tmp_fta, "fta", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_tp = tmp_player.Current.GetAttribute("tp", "")
                recDat(tmp_tp, "tp", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_blk = tmp_player.Current.GetAttribute("blk", "")
                recDat(tmp_blk, "blk", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_stl = tmp_player.Current.GetAttribute("stl", "")
                recDat(tmp_stl, "stl", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_ast = tmp_player.Current.GetAttribute("ast", "")
                recDat(tmp_ast, "ast", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_min = tmp_player.Current.GetAttribute("min", "")
                recDat(tmp_min, "min", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_oreb = tmp_player.Current.GetAttribute("oreb", "")
                recDat(tmp_oreb, "oreb", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_dreb = tmp_player.Current.GetAttribute("dreb", "")
                recDat(tmp_dreb, "dreb", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_treb = tmp_player.Current.GetAttribute("treb", "")
                recDat(tmp_treb, "treb", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_pf = tmp_player.Current.GetAttribute("pf", "")
                recDat(tmp_pf, "pf", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_tf = tmp_player.Current.GetAttribute("tf", "")
                recDat(tmp_tf, "tf", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
                tmp_to = tmp_player.Current.GetAttribute("to", "")
                recDat(tmp_to, "to", "teamInfo", "player", tmp_team_vh, tmp_playerUni)
            End While
            ' The navigator went down two levels, so it moves up two, back to the team element.
            tmp_team.Current.MoveToParent()
            tmp_team.Current.MoveToParent()
        End While

        'Guarda en la base de datos la data del nodo play
        tmp_Plays_iter = nav_xml.Select("/bbgame/plays/play")
        ' Plays are read after all teams, so their rows follow the team rows.
        While tmp_Plays_iter.MoveNext
            ' Incremented before any row of this play is written, so each play's rows share one
            ' idplay value, starting at 1 and independent of the play's own id attribute.
            idPlay += 1
            tmp_id = tmp_Plays_iter.Current.GetAttribute("id", "")
            ' The id row has no primaryK. The period, time, clock and action rows below take the
            ' id as primaryK and leave team empty through the skipped argument.
            recDat(tmp_id, "id", "teamInfo", "plays")
            tmp_period = tmp_Plays_iter.Current.GetAttribute("period", "")
            recDat(tmp_period, "period", "teamInfo", "plays", , tmp_id)
            tmp_time_total = tmp_Plays_iter.Current.GetAttribute("time", "")
            recDat(tmp_time_total, "time", "teamInfo", "plays", , tmp_id)
            tmp_time_reloj = tmp_Plays_iter.Current.GetAttribute("clock", "")
            recDat(tmp_time_reloj, "clock", "teamInfo", "plays", , tmp_id)
            tmp_action = tmp_Plays_iter.Current.GetAttribute("action", "")
            recDat(tmp_action, "action", "teamInfo", "plays", , tmp_id)
        End While

        conn.Close()
        ' Main ignores this result.
        Return "OK"
    End Function

    ''' <summary>
    ''' Rewrites the file in place, with the five diaeresis vowels in upper and lower case replaced
    ''' by their plain letters. Other accented letters such as á or ñ are left as they are.
    ''' OpenOrCreate means a missing path yields a new empty file, which XPathDocument then cannot
    ''' parse in st_Load.
    ''' </summary>
    Public Sub ChangeXML(ByVal filename As String)
        Dim myfile As New System.IO.FileStream(filename, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim xWriter As New IO.StreamWriter(myfile)
        ' Reader and writer share one stream, so the whole read must finish before Position is
        ' reset for the write. The reader decodes as UTF-8 unless a byte order mark says
        ' otherwise, and the writer encodes UTF-8.
        Dim oSR As New IO.StreamReader(myfile)
        Dim strFromFile As String = oSR.ReadToEnd
        strFromFile = strFromFile.Replace("ä", "a")
        strFromFile = strFromFile.Replace("Ä", "A")
        strFromFile = strFromFile.Replace("ë", "e")
        strFromFile = strFromFile.Replace("Ë", "E")
        strFromFile = strFromFile.Replace("ï", "i")
        strFromFile = strFromFile.Replace("Ï", "I")
        strFromFile = strFromFile.Replace("ö", "o")
        strFromFile = strFromFile.Replace("Ö", "O")
        strFromFile = strFromFile.Replace("ü", "u")
        strFromFile = strFromFile.Replace("Ü", "U")
        ' Rewinds the shared stream so the write overwrites the file from its start.
        myfile.Position = 0
        ' The length is set in characters, not bytes, and writing past it grows the file again.
        ' For "Müller" stored as 7 UTF-8 bytes, the result is "Muller", 6 characters, so the file
        ' is cut to 6 bytes and the 6 ASCII bytes fill it exactly.
        myfile.SetLength(strFromFile.Length)
        xWriter.Write(strFromFile)
        xWriter.Flush()
        ' Closing the writer also closes myfile, so the Close call after it has nothing left to
        ' do.
        xWriter.Close()
        myfile.Close()
    End Sub

End Module
