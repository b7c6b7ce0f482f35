' Holds the game's lookup tables in memory. LoadGameData reads one encrypted file from the Data
' folder under the application's startup directory and decrypts it with the caller's key. It then
' decodes the result as UTF-16 text and splits it on ';' into 40 sections, handing each section by
' position to its own loader. Each loader breaks its section into lines, has a fresh record object
' parse each non-empty line, and adds it to one Collection field; 37 of the 40 add under a string
' key of "ID" plus one field of the record. The List functions return those same Collection
' objects, and the Find functions look records up by integer ID, falling back to a new empty
' record when the key is absent. Until a load gets past the section-count check, every collection
' stays empty and every Find returns a blank record.
Imports System.Text

''' <summary>
''' ゲームデータオブジェクト
''' </summary>
Public Class GameDataStore

#Region "変数"
    ''' <summary>
    ''' データオブジェクト格納領域
    ''' </summary>
    Private itemCollection As New Collection
    ''' <summary>
    ''' Collections are created once with the instance. LoadGameData empties them all before
    ''' it refills them from a file that splits into 40 tables.
    ''' </summary>
    Private skillCollection As New Collection
    ''' <summary>
    ''' The remaining fields, like the two above, each hold the records of one section of the data
    ''' file. What ties a field to a position in the file is the order in which LoadGameData lists
    ''' it in its clearing loop and feeds it a section; the field names play no part in that.
    ''' </summary>
    Private questCollection As New Collection
    Private monsterCollection As New Collection
    Private weaponCollection As New Collection
    Private armorCollection As New Collection
    Private mapCollection As New Collection
    Private shopCollection As New Collection
    Private eventCollection As New Collection
    ''' <summary>
    ''' Filled by LoadTexts without keys, so duplicate rows are kept. Its items can be reached only
    ''' by 1-based position or enumeration through TextList.
    ''' </summary>
    Private textCollection As New Collection
    Private characterCollection As New Collection
    Private partyCollection As New Collection
    Private spellCollection As New Collection
    Private stageCollection As New Collection
    Private dialogCollection As New Collection
    Private enemyCollection As New Collection
    Private treasureCollection As New Collection
    Private towerCollection As New Collection
    Private battleCollection As New Collection
    Private abilityCollection As New Collection
    Private rankCollection As New Collection
    Private recipeCollection As New Collection
    Private guildCollection As New Collection
    Private bossCollection As New Collection
    Private weatherCollection As New Collection
    Private hintCollection As New Collection
    Private cutsceneCollection As New Collection
    Private bonusCollection As New Collection
    Private shrineCollection As New Collection
    Private petCollection As New Collection
    Private vehicleCollection As New Collection
    Private keyCollection As New Collection
    Private tavernCollection As New Collection
    Private mountCollection As New Collection
    Private gateCollection As New Collection
    ''' <summary>
    ''' Like textCollection, filled without keys by LoadRewards and reachable only through
    ''' RewardList by position or enumeration.
    ''' </summary>
    Private rewardCollection As New Collection
    Private puzzleCollection As New Collection
    ''' <summary>
    ''' Also unkeyed, filled by LoadCodes and exposed only through CodeList.
    ''' </summary>
    Private codeCollection As New Collection
    Private zoneCollection As New Collection
    ''' <summary>
    ''' Last of the 40 fields; it receives section index 39, the final piece of the split string.
    ''' </summary>
    Private bestiaryCollection As New Collection

#End Region

#Region "ゲームデータ読み込み"
    ''' <summary>
    ''' ゲームデータを読み込む
    ''' </summary>
    Public Function LoadGameData(ByVal 暗号化キー As String) As Boolean

        'ゲームデータファイルの場所を指定してください
        Dim 保存ファイルPath As String = Application.StartupPath & "\Data\trialkrpe3gamedata.yrt"

        ' Only the existence result is kept, and it also serves as the return value at the end. A
        ' missing file therefore makes LoadGameData return False without clearing any collection
        ' or showing a message.
        Dim ファイル存在 = Painter.DataFile.FileExists(保存ファイルPath)

        'ファイルが存在すれば復号化して読み込む
        If ファイル存在 = True Then

            'ファイルバイト配列の取得
            Dim ファイルバイト配列 As Byte() = Painter.DataFile.ReadAllBytes(保存ファイルPath)
            '復号化したバイト配列の取得
            Dim 復号化後ファイルバイト配列 As Byte() = CommonUtils.DecryptBytes(ファイルバイト配列, 暗号化キー)
            'バイト配列から文字列を取得
            Dim 保存バイト文字列 As String = System.Text.Encoding.Unicode.GetString(復号化後ファイルバイト配列, 0, 復号化後ファイルバイト配列.Length)

            '保存文字列を;で区切ってデータクラスの配列にする
            Dim 区切ったデータ As String() = 保存バイト文字列.Split(";")

            ' Exactly 40 pieces means exactly 39 ';' characters in the decoded text. A ';' inside
            ' any field, or a trailing ';' that adds an empty 41st piece, fails this check.
            ' Because the clearing loop runs only after the check passes, a failed check leaves
            ' whatever an earlier successful load stored.
            If 区切ったデータ.Length = 40 Then


                'データオブジェクトの格納
                For Each 格納領域 As Collection In {itemCollection, skillCollection, questCollection, monsterCollection,
                        weaponCollection, armorCollection, mapCollection, shopCollection, eventCollection, textCollection,
                        characterCollection, partyCollection, spellCollection, stageCollection, dialogCollection,
                        enemyCollection, treasureCollection, towerCollection, battleCollection, abilityCollection,
                        rankCollection, recipeCollection, guildCollection, bossCollection, weatherCollection,
                        hintCollection, cutsceneCollection, bonusCollection, shrineCollection, petCollection,
                        vehicleCollection, keyCollection, tavernCollection, mountCollection, gateCollection,
                        rewardCollection, puzzleCollection, codeCollection, zoneCollection, bestiaryCollection}
                    格納領域.Clear()
                Next

                ' Piece i goes to the i-th loader, in the same order as the clearing loop above.
                ' No Try surrounds these calls. If a parser throws or a keyed Add meets a
                ' duplicate key, the exception leaves LoadGameData with earlier sections filled,
                ' the failing one partly filled, and the later ones still empty from the Clear.
                LoadItems(区切ったデータ(0))
                LoadSkills(区切ったデータ(1))
                LoadQuests(区切ったデータ(2))
                LoadMonsters(区切ったデータ(3))
                LoadWeapons(区切ったデータ(4))
                LoadArmors(区切ったデータ(5))
                LoadMaps(区切ったデータ(6))
                LoadShops(区切ったデータ(7))
                LoadEvents(区切ったデータ(8))
                LoadTexts(区切ったデータ(9))
                LoadCharacters(区切ったデータ(10))
                LoadParties(区切ったデータ(11))
                LoadSpells(区切ったデータ(12))
                LoadStages(区切ったデータ(13))
                LoadDialogs(区切ったデータ(14))
                LoadEnemies(区切ったデータ(15))
                LoadTreasures(区切ったデータ(16))
                LoadTowers(区切ったデータ(17))
                LoadBattles(区切ったデータ(18))
                LoadAbilities(区切ったデータ(19))
                LoadRanks(区切ったデータ(20))
                LoadRecipes(区切ったデータ(21))
                LoadGuilds(区切ったデータ(22))
                LoadBosses(区切ったデータ(23))
                LoadWeathers(区切ったデータ(24))
                LoadHints(区切ったデータ(25))
                LoadCutscenes(区切ったデータ(26))
                LoadBonuses(区切ったデータ(27))
                LoadShrines(区切ったデータ(28))
                LoadPets(区切ったデータ(29))
                LoadVehicles(区切ったデータ(30))
                LoadKeys(区切ったデータ(31))
                LoadTaverns(区切ったデータ(32))
                LoadMounts(区切ったデータ(33))
                LoadGates(区切ったデータ(34))
                LoadRewards(区切ったデータ(35))
                LoadPuzzles(区切ったデータ(36))
                LoadCodes(区切ったデータ(37))
                LoadZones(区切ったデータ(38))
                ' Index 39 is the last piece. After this call, control falls through to return the
                ' existence flag, which is True on this path.
                LoadBestiary(区切ったデータ(39))

            Else
                ' The dialog appears only for a section-count mismatch. A missing file returns
                ' False silently, so callers cannot tell the two failures apart from the return
                ' value alone.
                MsgBox("ゲームデータを正常に復号できませんでした")
                Return False
            End If
        End If

        ' Reached on two paths: the file was absent, giving False, or all 40 sections loaded,
        ' giving True.
        Return ファイル存在

    End Function


    ''' <summary>
    ''' データオブジェクトの格納
    ''' </summary>
    ''' <param name="読み込んだ文字列">ファイルから読み込んだデータ文字列</param>

    Private Sub LoadItems(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        ' CrLf is first turned into a lone Cr, so both Windows line ends and bare Cr split the
        ' section into rows; a bare Lf is not a separator and stays inside its row. Example: "1,a"
        ' CrLf "2,b" CrLf becomes "1,a" Cr "2,b" Cr, which splits into "1,a", "2,b" and a trailing
        ' "", and the empty piece is skipped below. Like every loader, this one assumes
        ' LoadGameData has just cleared its collection; run twice without a Clear, the second pass
        ' would hit duplicate keys.
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        ' Split always returns at least one element, so an empty section yields a single "" and
        ' adds nothing. A row of only spaces is not "" and is handed to the parser.
        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FourteenFieldRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                ' The key is "ID" followed by the text form of Value1 as Parse set it: a Value1 of
                ' 7 gives "ID7", the same key FindItem(7) builds. Collection keys are compared
                ' without regard to case, and a second row with the same Value1 raises an
                ' ArgumentException that ends the whole load. Setting the local to Nothing
                ' afterwards drops only the local reference; the collection keeps the object.
                itemCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Same row handling as LoadItems, except that each row is read by LoadFromText on a
    ''' FiveFieldRow and keyed on its First member.
    ''' </summary>
    Private Sub LoadSkills(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FiveFieldRow

                読込データオブジェクト.LoadFromText(データ列(データ列のオブジェクト))
                ' FindSkill reaches a record only when the text of First equals the decimal form
                ' of the integer it is given; a First that reads "03" would be stored as "ID03"
                ' and not found by FindSkill(3).
                skillCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.First)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows become QuadFieldRow objects through LoadFromText and are keyed on First.
    ''' </summary>
    Private Sub LoadQuests(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New QuadFieldRow

                読込データオブジェクト.LoadFromText(データ列(データ列のオブジェクト))
                ' The key is read after LoadFromText returns, so it reflects whatever that method
                ' left in First; two rows that leave the same value there make the second Add
                ' throw.
                questCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.First)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into IntStringIntRecord objects by Parse and keyed on Value1.
    ''' </summary>
    Private Sub LoadMonsters(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New IntStringIntRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                monsterCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows go through LoadFromCsv on a UnitRecord2, and the key comes from UnitId rather than a
    ''' Value1 member.
    ''' </summary>
    Private Sub LoadWeapons(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New UnitRecord2

                読込データオブジェクト.LoadFromCsv(データ列(データ列のオブジェクト))
                ' Example: a row whose UnitId ends up as 4 is stored as "ID4", the key
                ' FindWeapon(4) asks for.
                weaponCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.UnitId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are handled as in LoadItems and keyed on ShipClass. A repeated ShipClass throws and aborts the
    ''' load.
    ''' </summary>
    Private Sub LoadArmors(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ArmorRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                ' Example: a row whose ShipClass comes out as 12 is stored under "ID12", which
                ' FindArmor(12) looks up.
                armorCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.ShipClass)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Each row is read by LoadFromText into a RecordEntry and keyed on RecordId.
    ''' </summary>
    Private Sub LoadMaps(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New RecordEntry

                読込データオブジェクト.LoadFromText(データ列(データ列のオブジェクト))
                mapCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.RecordId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into FourIntListRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadShops(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FourIntListRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                shopCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into FourIntTableRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadEvents(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FourIntTableRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                eventCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by LoadFromText into FiveFieldRecord objects, and this is one of the three
    ''' loaders that store without a key.
    ''' </summary>
    Private Sub LoadTexts(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FiveFieldRecord

                読込データオブジェクト.LoadFromText(データ列(データ列のオブジェクト))
                ' With no key, duplicates are never rejected and rows keep file order: position 1
                ' holds the first non-empty row of the section.
                textCollection.Add(読込データオブジェクト)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into TenFieldRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadCharacters(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New TenFieldRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                characterCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into LabeledSixRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadParties(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New LabeledSixRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                partyCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are handled as in LoadItems and keyed on FleetId.
    ''' </summary>
    Private Sub LoadSpells(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FleetData

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                ' Example: FleetId 3 gives the key "ID3", which FindSpell(3) looks up; a repeated
                ' FleetId throws here and stops the load.
                spellCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.FleetId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' This loader calls ParseLine on a CharacterRecord2 and keys on its Number member.
    ''' </summary>
    Private Sub LoadStages(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New CharacterRecord2

                読込データオブジェクト.ParseLine(データ列(データ列のオブジェクト))
                stageCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Number)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by LoadRecord into CharacterRecord objects and keyed on Stat0.
    ''' </summary>
    Private Sub LoadDialogs(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New CharacterRecord

                読込データオブジェクト.LoadRecord(データ列(データ列のオブジェクト))
                dialogCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Stat0)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by LoadFromCsv into ProfileRecord objects and keyed on RecordId.
    ''' </summary>
    Private Sub LoadEnemies(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ProfileRecord

                読込データオブジェクト.LoadFromCsv(データ列(データ列のオブジェクト))
                enemyCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.RecordId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into Bonus objects and keyed on Id. These are the treasure records, not the
    ''' bonus section, which LoadBonuses fills with ItemData.
    ''' </summary>
    Private Sub LoadTreasures(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New Bonus

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                treasureCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Id)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into SevenIntRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadTowers(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New SevenIntRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                towerCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into SixIntRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadBattles(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New SixIntRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                battleCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into FiveIntRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadAbilities(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FiveIntRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                abilityCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are handled as in LoadItems and keyed on HarborId.
    ''' </summary>
    Private Sub LoadRanks(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New Harbor

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                ' Example: a HarborId of 9 is stored as "ID9", reached by FindRank(9).
                rankCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.HarborId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into IntStringRecord objects and keyed on Value, the only loader that uses a
    ''' member by that name.
    ''' </summary>
    Private Sub LoadRecipes(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New IntStringRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                recipeCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into FourIntSetRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadGuilds(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FourIntSetRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                guildCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by LoadFromCsv into QuestRecord objects and keyed on QuestId. They fill the
    ''' boss collection, while quest rows go to QuadFieldRow objects in LoadQuests.
    ''' </summary>
    Private Sub LoadBosses(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New QuestRecord

                読込データオブジェクト.LoadFromCsv(データ列(データ列のオブジェクト))
                bossCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.QuestId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into IntStringIntSetRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadWeathers(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New IntStringIntSetRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                weatherCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by LoadRecord into ItemRecord objects and keyed on Value0.
    ''' </summary>
    Private Sub LoadHints(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ItemRecord

                読込データオブジェクト.LoadRecord(データ列(データ列のオブジェクト))
                hintCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value0)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by LoadFromCsv into ShopRecord objects keyed on ShopId, and stored in the
    ''' cutscene collection.
    ''' </summary>
    Private Sub LoadCutscenes(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ShopRecord

                読込データオブジェクト.LoadFromCsv(データ列(データ列のオブジェクト))
                cutsceneCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.ShopId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by ParseRecord into ItemData objects and keyed on Id.
    ''' </summary>
    Private Sub LoadBonuses(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ItemData

                読込データオブジェクト.ParseRecord(データ列(データ列のオブジェクト))
                bonusCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Id)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into RecipeDiscovery objects and keyed on Id.
    ''' </summary>
    Private Sub LoadShrines(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New RecipeDiscovery

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                shrineCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Id)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into ThreeIntPairRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadPets(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ThreeIntPairRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                petCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by LoadFromCsv into ItemRecord2 objects and keyed on ItemId.
    ''' </summary>
    Private Sub LoadVehicles(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ItemRecord2

                読込データオブジェクト.LoadFromCsv(データ列(データ列のオブジェクト))
                vehicleCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.ItemId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into FourIntRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadKeys(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FourIntRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                keyCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into VisitorQuota objects and keyed on Id.
    ''' </summary>
    Private Sub LoadTaverns(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New VisitorQuota

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                tavernCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Id)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are read by LoadFromCsv into EventRecord objects and keyed on EventId.
    ''' </summary>
    Private Sub LoadMounts(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New EventRecord

                読込データオブジェクト.LoadFromCsv(データ列(データ列のオブジェクト))
                mountCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.EventId)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into ThreeIntRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadGates(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ThreeIntRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                gateCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into ThreeIntTableRecord objects and stored without a key.
    ''' </summary>
    Private Sub LoadRewards(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New ThreeIntTableRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                ' Unkeyed, so every non-empty row is kept in file order, repeats included, and the
                ' collection's size equals the section's non-empty row count.
                rewardCollection.Add(読込データオブジェクト)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into IntIntStringRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadPuzzles(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New IntIntStringRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                puzzleCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into FourIntEntryRecord objects and stored without a key, the third such
    ''' loader after LoadTexts and LoadRewards.
    ''' </summary>
    Private Sub LoadCodes(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New FourIntEntryRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                ' No key is given, so repeated rows never throw here, and CodeList is the only way
                ' this class exposes them.
                codeCollection.Add(読込データオブジェクト)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Rows are parsed into SixIntTableRecord objects and keyed on Value1.
    ''' </summary>
    Private Sub LoadZones(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New SixIntTableRecord

                読込データオブジェクト.Parse(データ列(データ列のオブジェクト))
                zoneCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.Value1)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub


    ''' <summary>
    ''' Handles index 39, the final section. Rows are read by LoadFromText into PairFieldRow objects
    ''' and keyed on First.
    ''' </summary>
    Private Sub LoadBestiary(ByVal 読み込んだ文字列 As String)

        'さらにラインで区切る
        Dim カンマ改行を変換文字列 As String = 読み込んだ文字列.Replace(ControlChars.CrLf, ControlChars.Cr)
        Dim データ列() As String = カンマ改行を変換文字列.Split(ControlChars.Cr)

        For データ列のオブジェクト = 0 To データ列.Count - 1
            'データがある場合復元していく
            If データ列(データ列のオブジェクト) <> "" Then

                'データオブジェクト配列のオブジェクト生成
                Dim 読込データオブジェクト As New PairFieldRow

                読込データオブジェクト.LoadFromText(データ列(データ列のオブジェクト))
                ' A duplicate First here throws after all 39 earlier sections are already filled,
                ' leaving only this collection incomplete.
                bestiaryCollection.Add(読込データオブジェクト, "ID" & 読込データオブジェクト.First)

                読込データオブジェクト = Nothing

            End If
        Next

    End Sub

#Region "データオブジェクト取得用関数"

    ''' <summary>
    ''' Returns the live Collection, not a copy, so items a caller adds or removes change the store.
    ''' LoadGameData empties and refills these same objects instead of replacing them, so a
    ''' reference taken before a reload shows the reloaded rows afterwards.
    ''' </summary>
    Public Function ItemList() As Collection
        Return itemCollection
    End Function

    Public Function SkillList() As Collection
        Return skillCollection
    End Function

    Public Function QuestList() As Collection
        Return questCollection
    End Function

    Public Function MonsterList() As Collection
        Return monsterCollection
    End Function

    Public Function WeaponList() As Collection
        Return weaponCollection
    End Function

    Public Function ArmorList() As Collection
        Return armorCollection
    End Function

    Public Function MapList() As Collection
        Return mapCollection
    End Function

    Public Function ShopList() As Collection
        Return shopCollection
    End Function

    Public Function EventList() As Collection
        Return eventCollection
    End Function

    ''' <summary>
    ''' Within this class, the text records are reachable only through this function, by 1-based
    ''' index or For Each, because LoadTexts stores them without keys.
    ''' </summary>
    Public Function TextList() As Collection
        Return textCollection
    End Function

    Public Function CharacterList() As Collection
        Return characterCollection
    End Function

    Public Function PartyList() As Collection
        Return partyCollection
    End Function

    Public Function SpellList() As Collection
        Return spellCollection
    End Function

    Public Function StageList() As Collection
        Return stageCollection
    End Function

    Public Function DialogList() As Collection
        Return dialogCollection
    End Function

    Public Function EnemyList() As Collection
        Return enemyCollection
    End Function

    Public Function TreasureList() As Collection
        Return treasureCollection
    End Function

    Public Function TowerList() As Collection
        Return towerCollection
    End Function

    Public Function BattleList() As Collection
        Return battleCollection
    End Function

    Public Function AbilityList() As Collection
        Return abilityCollection
    End Function

    Public Function RankList() As Collection
        Return rankCollection
    End Function

    Public Function RecipeList() As Collection
        Return recipeCollection
    End Function

    Public Function GuildList() As Collection
        Return guildCollection
    End Function

    Public Function BossList() As Collection
        Return bossCollection
    End Function

    Public Function WeatherList() As Collection
        Return weatherCollection
    End Function

    Public Function HintList() As Collection
        Return hintCollection
    End Function

    Public Function CutsceneList() As Collection
        Return cutsceneCollection
    End Function

    Public Function BonusList() As Collection
        Return bonusCollection
    End Function

    Public Function ShrineList() As Collection
        Return shrineCollection
    End Function

    Public Function PetList() As Collection
        Return petCollection
    End Function

    Public Function VehicleList() As Collection
        Return vehicleCollection
    End Function

    Public Function KeyList() As Collection
        Return keyCollection
    End Function

    Public Function TavernList() As Collection
        Return tavernCollection
    End Function

    Public Function MountList() As Collection
        Return mountCollection
    End Function

    Public Function GateList() As Collection
        Return gateCollection
    End Function

    ''' <summary>
    ''' Reward records carry no keys, so callers index by position starting at 1 or enumerate.
    ''' </summary>
    Public Function RewardList() As Collection
        Return rewardCollection
    End Function

    Public Function PuzzleList() As Collection
        Return puzzleCollection
    End Function

    ''' <summary>
    ''' Code records carry no keys either and are reached only through the collection returned here.
    ''' </summary>
    Public Function CodeList() As Collection
        Return codeCollection
    End Function

    Public Function ZoneList() As Collection
        Return zoneCollection
    End Function

    ''' <summary>
    ''' Last of the accessors; like the others, it hands out the same object that LoadGameData
    ''' clears on each successful reload.
    ''' </summary>
    Public Function BestiaryList() As Collection
        Return bestiaryCollection
    End Function
    ''' <summary>
    ''' Builds the same "ID"-prefixed key the loader used, e.g. FindItem(42) asks for "ID42". A
    ''' missing key makes the Collection indexer throw, and the bare Catch turns that, or any other
    ''' exception, into a new default FourteenFieldRecord. That object is not stored, so each miss
    ''' yields a different instance, and callers can tell a miss from a real record only by its
    ''' field values.
    ''' </summary>
    Public Function FindItem(ByVal 取得ID As Integer) As FourteenFieldRecord
        Try
            ' The indexer returns Object, and the implicit conversion to FourteenFieldRecord
            ' relies on Option Strict being Off.
            Return itemCollection("ID" & 取得ID)
        Catch
            Return New FourteenFieldRecord
        End Try
    End Function


    ''' <summary>
    ''' Same pattern as FindItem: key "ID" plus the integer, with a blank FiveFieldRow on a miss.
    ''' </summary>
    Public Function FindSkill(ByVal 取得ID As Integer) As FiveFieldRow
        Try
            Return skillCollection("ID" & 取得ID)
        Catch
            Return New FiveFieldRow
        End Try
    End Function


    ''' <summary>
    ''' Matches only records whose First produced the same "ID" key in LoadQuests; any other ID gets
    ''' a new QuadFieldRow.
    ''' </summary>
    Public Function FindQuest(ByVal 取得ID As Integer) As QuadFieldRow
        Try
            Return questCollection("ID" & 取得ID)
        Catch
            Return New QuadFieldRow
        End Try
    End Function


    ''' <summary>
    ''' On a miss, returns a new IntStringIntRecord instead of Nothing, so callers need no null
    ''' check but must check the fields themselves.
    ''' </summary>
    Public Function FindMonster(ByVal 取得ID As Integer) As IntStringIntRecord
        Try
            Return monsterCollection("ID" & 取得ID)
        Catch
            Return New IntStringIntRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the UnitId key written in LoadWeapons.
    ''' </summary>
    Public Function FindWeapon(ByVal 取得ID As Integer) As UnitRecord2
        Try
            Return weaponCollection("ID" & 取得ID)
        Catch
            Return New UnitRecord2
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the ShipClass key written in LoadArmors; FindArmor(12) asks for "ID12".
    ''' </summary>
    Public Function FindArmor(ByVal 取得ID As Integer) As ArmorRecord
        Try
            Return armorCollection("ID" & 取得ID)
        Catch
            Return New ArmorRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the RecordId key from LoadMaps.
    ''' </summary>
    Public Function FindMap(ByVal 取得ID As Integer) As RecordEntry
        Try
            Return mapCollection("ID" & 取得ID)
        Catch
            Return New RecordEntry
        End Try
    End Function


    ''' <summary>
    ''' A miss, including any call before a successful load, gives a fresh FourIntListRecord.
    ''' </summary>
    Public Function FindShop(ByVal 取得ID As Integer) As FourIntListRecord
        Try
            Return shopCollection("ID" & 取得ID)
        Catch
            Return New FourIntListRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadEvents.
    ''' </summary>
    Public Function FindEvent(ByVal 取得ID As Integer) As FourIntTableRecord
        Try
            Return eventCollection("ID" & 取得ID)
        Catch
            Return New FourIntTableRecord
        End Try
    End Function


    ''' <summary>
    ''' Example: FindCharacter(0) asks for "ID0", which exists only if some row's Value1 produced
    ''' "0".
    ''' </summary>
    Public Function FindCharacter(ByVal 取得ID As Integer) As TenFieldRecord
        Try
            Return characterCollection("ID" & 取得ID)
        Catch
            Return New TenFieldRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadParties.
    ''' </summary>
    Public Function FindParty(ByVal 取得ID As Integer) As LabeledSixRecord
        Try
            Return partyCollection("ID" & 取得ID)
        Catch
            Return New LabeledSixRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the FleetId key from LoadSpells.
    ''' </summary>
    Public Function FindSpell(ByVal 取得ID As Integer) As FleetData
        Try
            Return spellCollection("ID" & 取得ID)
        Catch
            Return New FleetData
        End Try
    End Function


    ''' <summary>
    ''' Uses the Number key from LoadStages.
    ''' </summary>
    Public Function FindStage(ByVal 取得ID As Integer) As CharacterRecord2
        Try
            Return stageCollection("ID" & 取得ID)
        Catch
            Return New CharacterRecord2
        End Try
    End Function


    ''' <summary>
    ''' Uses the Stat0 key from LoadDialogs.
    ''' </summary>
    Public Function FindDialog(ByVal 取得ID As Integer) As CharacterRecord
        Try
            Return dialogCollection("ID" & 取得ID)
        Catch
            Return New CharacterRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the RecordId key from LoadEnemies.
    ''' </summary>
    Public Function FindEnemy(ByVal 取得ID As Integer) As ProfileRecord
        Try
            Return enemyCollection("ID" & 取得ID)
        Catch
            Return New ProfileRecord
        End Try
    End Function


    ''' <summary>
    ''' Returns a Bonus, the type LoadTreasures stores, which differs from FindBonus's ItemData.
    ''' </summary>
    Public Function FindTreasure(ByVal 取得ID As Integer) As Bonus
        Try
            Return treasureCollection("ID" & 取得ID)
        Catch
            Return New Bonus
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadTowers.
    ''' </summary>
    Public Function FindTower(ByVal 取得ID As Integer) As SevenIntRecord
        Try
            Return towerCollection("ID" & 取得ID)
        Catch
            Return New SevenIntRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadBattles.
    ''' </summary>
    Public Function FindBattle(ByVal 取得ID As Integer) As SixIntRecord
        Try
            Return battleCollection("ID" & 取得ID)
        Catch
            Return New SixIntRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadAbilities.
    ''' </summary>
    Public Function FindAbility(ByVal 取得ID As Integer) As FiveIntRecord
        Try
            Return abilityCollection("ID" & 取得ID)
        Catch
            Return New FiveIntRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the HarborId key from LoadRanks.
    ''' </summary>
    Public Function FindRank(ByVal 取得ID As Integer) As Harbor
        Try
            Return rankCollection("ID" & 取得ID)
        Catch
            Return New Harbor
        End Try
    End Function


    ''' <summary>
    ''' Matches the key LoadRecipes built from Value.
    ''' </summary>
    Public Function FindRecipe(ByVal 取得ID As Integer) As IntStringRecord
        Try
            Return recipeCollection("ID" & 取得ID)
        Catch
            Return New IntStringRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadGuilds.
    ''' </summary>
    Public Function FindGuild(ByVal 取得ID As Integer) As FourIntSetRecord
        Try
            Return guildCollection("ID" & 取得ID)
        Catch
            Return New FourIntSetRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the QuestId key from LoadBosses.
    ''' </summary>
    Public Function FindBoss(ByVal 取得ID As Integer) As QuestRecord
        Try
            Return bossCollection("ID" & 取得ID)
        Catch
            Return New QuestRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadWeathers.
    ''' </summary>
    Public Function FindWeather(ByVal 取得ID As Integer) As IntStringIntSetRecord
        Try
            Return weatherCollection("ID" & 取得ID)
        Catch
            Return New IntStringIntSetRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the Value0 key from LoadHints.
    ''' </summary>
    Public Function FindHint(ByVal 取得ID As Integer) As ItemRecord
        Try
            Return hintCollection("ID" & 取得ID)
        Catch
            Return New ItemRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the ShopId key from LoadCutscenes.
    ''' </summary>
    Public Function FindCutscene(ByVal 取得ID As Integer) As ShopRecord
        Try
            Return cutsceneCollection("ID" & 取得ID)
        Catch
            Return New ShopRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the Id key from LoadBonuses and returns ItemData.
    ''' </summary>
    Public Function FindBonus(ByVal 取得ID As Integer) As ItemData
        Try
            Return bonusCollection("ID" & 取得ID)
        Catch
            Return New ItemData
        End Try
    End Function


    ''' <summary>
    ''' Uses the Id key from LoadShrines.
    ''' </summary>
    Public Function FindShrine(ByVal 取得ID As Integer) As RecipeDiscovery
        Try
            Return shrineCollection("ID" & 取得ID)
        Catch
            Return New RecipeDiscovery
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadPets.
    ''' </summary>
    Public Function FindPet(ByVal 取得ID As Integer) As ThreeIntPairRecord
        Try
            Return petCollection("ID" & 取得ID)
        Catch
            Return New ThreeIntPairRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the ItemId key from LoadVehicles.
    ''' </summary>
    Public Function FindVehicle(ByVal 取得ID As Integer) As ItemRecord2
        Try
            Return vehicleCollection("ID" & 取得ID)
        Catch
            Return New ItemRecord2
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadKeys.
    ''' </summary>
    Public Function FindKey(ByVal 取得ID As Integer) As FourIntRecord
        Try
            Return keyCollection("ID" & 取得ID)
        Catch
            Return New FourIntRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the Id key from LoadTaverns.
    ''' </summary>
    Public Function FindTavern(ByVal 取得ID As Integer) As VisitorQuota
        Try
            Return tavernCollection("ID" & 取得ID)
        Catch
            Return New VisitorQuota
        End Try
    End Function


    ''' <summary>
    ''' Uses the EventId key from LoadMounts.
    ''' </summary>
    Public Function FindMount(ByVal 取得ID As Integer) As EventRecord
        Try
            Return mountCollection("ID" & 取得ID)
        Catch
            Return New EventRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadGates.
    ''' </summary>
    Public Function FindGate(ByVal 取得ID As Integer) As ThreeIntRecord
        Try
            Return gateCollection("ID" & 取得ID)
        Catch
            Return New ThreeIntRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadPuzzles.
    ''' </summary>
    Public Function FindPuzzle(ByVal 取得ID As Integer) As IntIntStringRecord
        Try
            Return puzzleCollection("ID" & 取得ID)
        Catch
            Return New IntIntStringRecord
        End Try
    End Function


    ''' <summary>
    ''' Looks up by the Value1 key from LoadZones.
    ''' </summary>
    Public Function FindZone(ByVal 取得ID As Integer) As SixIntTableRecord
        Try
            Return zoneCollection("ID" & 取得ID)
        Catch
            Return New SixIntTableRecord
        End Try
    End Function


    ''' <summary>
    ''' Uses the First key from LoadBestiary. As with every Find here, a miss gives a new unstored
    ''' object, so repeated misses do not grow the collection.
    ''' </summary>
    Public Function FindBestiary(ByVal 取得ID As Integer) As PairFieldRow
        Try
            Return bestiaryCollection("ID" & 取得ID)
        Catch
            Return New PairFieldRow
        End Try
    End Function

#End Region

#End Region

End Class
