' Holds one player's economy: turns, energy, level, gold, materials, climate, tiered upgrade and
' workshop counts, capacities, loans, lottery purchases and season records. Every number sits in a
' ProtectedLong created with the same key string. StartNewGame or LoadSaveData first runs ResetAll
' to set starting values. ProcessTurn then advances one turn: it redraws the seed, settles
' purchases, refills energy from capacity slot 15 and sometimes changes climate. The turn count
' drives the calendar helpers at eight turns per season and four seasons per year, and ToSaveData
' and LoadSaveData share one fixed slash-separated field order.
Partial Public Class EconomyState
    ''' <summary>
    ''' Turns per season; SettleSeason divides Turns by this to number the season it stores in the
    ''' history.
    ''' </summary>
    Const lDataMax As Integer = 8
    ''' <summary>
    ''' Wall-clock start of the current play session. ToSummaryString adds the seconds since then to
    ''' the play time and then moves it to Now; StartNewGame and ResetSessionTimer set it,
    ''' LoadSaveData does not.
    ''' </summary>
    Dim mSessionStart As DateTime

    Private mTurns As ProtectedLong
    Private mEnergy As ProtectedLong
    Private mLevel As ProtectedLong
    Private mFame As ProtectedLong
    Private mLumber As ProtectedLong
    Private mHammers As ProtectedLong
    Private mClimate As ProtectedLong
    Private mGold As ProtectedLong
    Private mPlayTime As New ElapsedTime
    Dim mCurrentIsland As ProtectedLong

    ''' <summary>
    ''' Five upgrade tiers, indices 0 to 4, read through the default UpgradeLevel property.
    ''' UpgradeFacility trades between neighbouring tiers, and ComputeQuestCell and
    ''' ComputeLevelBonus price quests and levels in these tiers.
    ''' </summary>
    Private mUpgradeLevels(4) As ProtectedLong
    ''' <summary>
    ''' Five workshop tiers; UpgradeWorkshop trades 100 of a lower tier for 20 of the next and back.
    ''' </summary>
    Dim mWorkshopLevels(4) As ProtectedLong
    ''' <summary>
    ''' Twenty-two capacity slots. Slot 15 is the energy cap used by RestoreEnergy, ProcessTurn and
    ''' StartNewGame, and CompleteQuest raises the slot whose index matches the quest.
    ''' </summary>
    Dim mCapacities(21) As ProtectedLong

    ''' <summary>
    ''' Seed is redrawn each turn and fed to CreateRandomSample. SeedSalt counts SpendEnergy calls
    ''' since the last turn, and GetSeedTotal adds the two.
    ''' </summary>
    Dim mSeed As ProtectedLong
    Dim mSeedSalt As ProtectedLong
    ''' <summary>
    ''' Active loans as ResourceStats, keyed "ID" plus FirstCount so RepayLoan and
    ''' ClearFinishedLoans can remove them by key.
    ''' </summary>
    Private mLoans As New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Holds 1 once the fixed 1,000,000 debt is paid and 0 before; read through HasPaidOffDebt.
    ''' </summary>
    Dim mDebtPaidOff As ProtectedLong
    ''' <summary>
    ''' Lottery tickets as EquipmentStats keyed "ID" plus PrimaryValue; the next draw in ProcessTurn
    ''' clears them.
    ''' </summary>
    Dim mPurchases As New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Completion count per quest; ComputeQuestCell turns a count into the price of the next
    ''' completion.
    ''' </summary>
    Dim mQuestProgress(14) As ProtectedLong
    ''' <summary>
    ''' Six metrics accumulated over the current season; SettleSeason compares them with the bests
    ''' and then zeroes them.
    ''' </summary>
    Dim mSeasonRecords(5) As ProtectedLong
    ''' <summary>
    ''' Seven lifetime totals that SetRegionRecordByRegion adds to.
    ''' </summary>
    Dim mRegionRecords(6) As ProtectedLong
    ''' <summary>
    ''' Best season-end value for each of the six season metrics.
    ''' </summary>
    Dim mBestSeasonRecords(5) As ProtectedLong
    ''' <summary>
    ''' Up to four past seasons as ZoneStats, newest at Collection position 1.
    ''' </summary>
    Dim mSeasonHistory As New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' Stored as 1 or 0 behind IsUnlockedLate and IsEnded.
    ''' </summary>
    Dim mUnlockedLate As ProtectedLong
    Dim mEnded As ProtectedLong

    ''' <summary>
    ''' Raw turn counter from which GetYear, GetSeasonIndex and GetTurnOfYear all derive;
    ''' ProcessTurn adds one per turn.
    ''' </summary>
    Public Property Turns As Integer
        Get
            Return mTurns.GetValue
        End Get
        Set(value As Integer)
            mTurns.SetValue(value)
        End Set
    End Property

    Public Sub AddTurns(value As Integer)
        mTurns.Increase(value)
    End Sub

    Public Sub RemoveTurns(value As Integer)
        mTurns.Decrease(value)
    End Sub

    ''' <summary>
    ''' Energy is reset to capacity slot 15 every turn. RemoveEnergy alone does not touch SeedSalt
    ''' or the lifetime total the way SpendEnergy does.
    ''' </summary>
    Public Property Energy As Integer
        Get
            Return mEnergy.GetValue
        End Get
        Set(value As Integer)
            mEnergy.SetValue(value)
        End Set
    End Property

    Public Sub AddEnergy(value As Integer)
        mEnergy.Increase(value)
    End Sub

    Public Sub RemoveEnergy(value As Integer)
        mEnergy.Decrease(value)
    End Sub

    Public Property Level As Integer
        Get
            Return mLevel.GetValue
        End Get
        Set(value As Integer)
            mLevel.SetValue(value)
        End Set
    End Property

    Public Sub AddLevel(value As Integer)
        mLevel.Increase(value)
    End Sub


    Public Sub RemoveLevel(value As Integer)
        mLevel.Decrease(value)
    End Sub




    ''' <summary>
    ''' ProcessTurn sets Fame to 0 every turn, so it holds only what was gained during the current
    ''' turn.
    ''' </summary>
    Public Property Fame As Integer
        Get
            Return mFame.GetValue
        End Get
        Set(value As Integer)
            mFame.SetValue(value)
        End Set
    End Property

    Public Sub AddFame(value As Integer)
        mFame.Increase(value)
    End Sub

    Public Sub RemoveFame(value As Integer)
        mFame.Decrease(value)
    End Sub

    ''' <summary>
    ''' Lumber and Hammers are saved and also written into ToSummaryString.
    ''' </summary>
    Public Property Lumber As Integer
        Get
            Return mLumber.GetValue
        End Get
        Set(value As Integer)
            mLumber.SetValue(value)
        End Set
    End Property

    Public Sub AddLumber(value As Integer)
        mLumber.Increase(value)
    End Sub

    Public Sub RemoveLumber(value As Integer)
        mLumber.Decrease(value)
    End Sub

    Public Property Hammers As Integer
        Get
            Return mHammers.GetValue
        End Get
        Set(value As Integer)
            mHammers.SetValue(value)
        End Set
    End Property

    Public Sub AddHammers(value As Integer)
        mHammers.Increase(value)
    End Sub

    Public Sub RemoveHammers(value As Integer)
        mHammers.Decrease(value)
    End Sub

    ''' <summary>
    ''' Read by GetMoodMultiplier and compared with GameLabels.QualityRank values in ProcessTurn.
    ''' ResetAll sets it to 3, and it may change on the first turn of each season.
    ''' </summary>
    Public Property Climate As Integer
        Get
            Return mClimate.GetValue
        End Get
        Set(value As Integer)
            mClimate.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Gold's ProtectedLong gets the largest Maximum set in New.
    ''' </summary>
    Public Property Gold As Integer
        Get
            Return mGold.GetValue
        End Get
        Set(value As Integer)
            mGold.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Plays the money sound before changing gold unless log is False. AddLoan, RepayLoan,
    ''' UpgradeFacility and UpgradeWorkshop call this pair with the default, so each of them plays
    ''' it.
    ''' </summary>
    Public Sub AddGold(value As Integer, Optional log As Boolean = True)
        If log = True Then Painter.Config.PlaySound("お金")
        mGold.Increase(value)
    End Sub

    ''' <summary>
    ''' Callers such as UpgradeFacility, UpgradeWorkshop and RepayLoan's fixed-debt branch compare
    ''' Gold with the amount before calling this.
    ''' </summary>
    Public Sub RemoveGold(value As Integer, Optional log As Boolean = True)
        If log = True Then Painter.Config.PlaySound("お金")
        mGold.Decrease(value)
    End Sub

    ''' <summary>
    ''' StartNewGame sets this to 13; ResetAll sets 0.
    ''' </summary>
    Public Property CurrentIsland As Integer
        Get
            Return mCurrentIsland.GetValue
        End Get
        Set(value As Integer)
            mCurrentIsland.SetValue(value)
        End Set
    End Property


    ''' <summary>
    ''' Default property, so Me(n) inside the class and instance(n) outside read tier n. Indexes of
    ''' 5 or more read as 0 and writes to them are ignored; ComputeLevelBonus reaches tier 5 at
    ''' Level 25 and so reads 0 there.
    ''' </summary>
    Default Public Property UpgradeLevel(ByVal num As Integer) As Integer
        Get
            Dim lReturn As Integer = 0
            If num < 5 Then lReturn = mUpgradeLevels(num).GetValue
            Return lReturn
        End Get
        Set(ByVal value As Integer)
            If num < 5 Then
                mUpgradeLevels(num).SetValue(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same upper-index guard as UpgradeLevel; an index of 5 or more does nothing.
    ''' </summary>
    Public Sub AddUpgradeLevel(ByVal num As Integer, ByVal value As Integer)
        If num < 5 Then
            mUpgradeLevels(num).Increase(value)
        End If
    End Sub

    Public Sub RemoveUpgradeLevel(ByVal num As Integer, ByVal value As Integer)
        If num < 5 Then
            mUpgradeLevels(num).Decrease(value)
        End If
    End Sub

    ''' <summary>
    ''' Indexes of 5 or more read as 0; the setters and adders below ignore them.
    ''' </summary>
    Public Function GetWorkshopLevel(ByVal num As Integer) As Integer
        Dim lReturn As Integer = 0
        If num < 5 Then lReturn = mWorkshopLevels(num).GetValue
        Return lReturn
    End Function

    Public Sub SetWorkshopLevel(ByVal num As Integer, ByVal value As Integer)
        If num < 5 Then
            mWorkshopLevels(num).SetValue(value)
        End If
    End Sub

    Public Sub AddWorkshopLevel(ByVal num As Integer, ByVal value As Integer)
        If num < 5 Then
            mWorkshopLevels(num).Increase(value)
        End If
    End Sub

    Public Sub RemoveWorkshopLevel(ByVal num As Integer, ByVal value As Integer)
        If num < 5 Then
            mWorkshopLevels(num).Decrease(value)
        End If
    End Sub

    ''' <summary>
    ''' Indexes of 22 or more read as 0, and the three writers below ignore them.
    ''' </summary>
    Public Function GetCapacity(ByVal num As Integer) As Integer
        Dim lReturn As Integer = 0
        If num < 22 Then lReturn = mCapacities(num).GetValue
        Return lReturn
    End Function

    Public Sub SetCapacity(ByVal num As Integer, ByVal value As Integer)
        If num < 22 Then
            mCapacities(num).SetValue(value)
        End If
    End Sub

    Public Sub AddCapacity(ByVal num As Integer, ByVal value As Integer)
        If num < 22 Then
            mCapacities(num).Increase(value)
        End If
    End Sub

    Public Sub RemoveCapacity(ByVal num As Integer, ByVal value As Integer)
        If num < 22 Then
            mCapacities(num).Decrease(value)
        End If
    End Sub

    ''' <summary>
    ''' Overwritten with a fresh random value by StartNewGame and by every ProcessTurn.
    ''' </summary>
    Public Property Seed As Integer
        Get
            Return mSeed.GetValue
        End Get
        Set(value As Integer)
            mSeed.SetValue(value)
        End Set
    End Property

    Public Property SeedSalt As Integer
        Get
            Return mSeedSalt.GetValue
        End Get
        Set(value As Integer)
            mSeedSalt.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' SpendEnergy adds one per call, and ProcessTurn resets the salt to 0 each turn.
    ''' </summary>
    Public Sub AddSeedSalt(value As Integer)
        mSeedSalt.Increase(value)
    End Sub

    Public Sub RemoveSeedSalt(value As Integer)
        mSeedSalt.Decrease(value)
    End Sub

    ''' <summary>
    ''' Only a stored 1 reads as True; any other stored value reads as False.
    ''' </summary>
    Public Property HasPaidOffDebt() As Boolean
        Get
            Dim lReturn As Boolean
            If mDebtPaidOff.GetValue = 1 Then
                lReturn = True
            Else : lReturn = False
            End If
            Return lReturn
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                mDebtPaidOff.SetValue(1)
            Else : mDebtPaidOff.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indexes of 15 or more read as 0, and SetQuestProgress ignores them.
    ''' </summary>
    Public Function GetQuestProgress(ByVal num As Integer) As Integer
        Dim lReturn As Integer = 0
        If num < 15 Then lReturn = mQuestProgress(num).GetValue
        Return lReturn
    End Function

    Public Sub SetQuestProgress(ByVal num As Integer, ByVal value As Integer)
        If num < 15 Then
            mQuestProgress(num).SetValue(value)
        End If
    End Sub

    ''' <summary>
    ''' Indexes of 6 or more read as 0, and SetSeasonRecord ignores them.
    ''' </summary>
    Public Function GetSeasonRecord(ByVal num As Integer) As Integer
        Dim lReturn As Integer = 0
        If num < 6 Then lReturn = mSeasonRecords(num).GetValue
        Return lReturn
    End Function

    Public Sub SetSeasonRecord(ByVal num As Integer, ByVal value As Integer)
        If num < 6 Then
            mSeasonRecords(num).SetValue(value)
        End If
    End Sub


    ''' <summary>
    ''' Indexes of 7 or more read as 0, and SetRegionRecord ignores them.
    ''' </summary>
    Public Function GetRegionRecord(ByVal num As Integer) As Integer
        Dim lReturn As Integer = 0
        If num < 7 Then lReturn = mRegionRecords(num).GetValue
        Return lReturn
    End Function

    Public Sub SetRegionRecord(ByVal num As Integer, ByVal value As Integer)
        If num < 7 Then
            mRegionRecords(num).SetValue(value)
        End If
    End Sub

    ''' <summary>
    ''' Returns the best-season value from mBestSeasonRecords, the same array SettleSeason raises.
    ''' </summary>
    Public Function GetPreviousSeasonRecord(ByVal num As Integer) As Integer
        Dim lReturn As Integer = 0
        If num < 6 Then lReturn = mBestSeasonRecords(num).GetValue
        Return lReturn
    End Function

    Public Sub SetPreviousSeasonRecord(ByVal num As Integer, ByVal value As Integer)
        If num < 6 Then
            mBestSeasonRecords(num).SetValue(value)
        End If
    End Sub

    ''' <summary>
    ''' Only a stored 1 reads as True.
    ''' </summary>
    Property IsUnlockedLate() As Boolean
        Get
            Dim lReturn As Boolean
            If mUnlockedLate.GetValue = 1 Then
                lReturn = True
            Else : lReturn = False
            End If
            Return lReturn
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                mUnlockedLate.SetValue(1)
            Else : mUnlockedLate.SetValue(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only a stored 1 reads as True; CanUnlockEnding needs this to be False.
    ''' </summary>
    Property IsEnded() As Boolean
        Get
            Dim lReturn As Boolean
            If mEnded.GetValue = 1 Then
                lReturn = True
            Else : lReturn = False
            End If
            Return lReturn
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                mEnded.SetValue(1)
            Else : mEnded.SetValue(0)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Gives every counter its own ProtectedLong with the same key and a start value of 0. Level
    ''' gets a Maximum of 25, Gold 9999999999, upgrade tiers 100 and workshop tiers 10000. The
    ''' arrays must be filled here because every accessor calls members on their elements directly.
    ''' ResetAll later sets the real starting values.
    ''' </summary>
    Public Sub New()
        mTurns = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mEnergy = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mLevel = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mLevel.Maximum = 25
        mFame = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mLumber = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mHammers = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mClimate = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mGold = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mGold.Maximum = 9999999999
        mCurrentIsland = New ProtectedLong("王国見聞録Ⅲ", 0, "")

        mUpgradeLevels(0) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mUpgradeLevels(0).Maximum = 100
        mUpgradeLevels(1) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mUpgradeLevels(1).Maximum = 100
        mUpgradeLevels(2) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mUpgradeLevels(2).Maximum = 100
        mUpgradeLevels(3) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mUpgradeLevels(3).Maximum = 100
        mUpgradeLevels(4) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mUpgradeLevels(4).Maximum = 100
        mWorkshopLevels(0) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mWorkshopLevels(0).Maximum = 10000
        mWorkshopLevels(1) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mWorkshopLevels(1).Maximum = 10000
        mWorkshopLevels(2) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mWorkshopLevels(2).Maximum = 10000
        mWorkshopLevels(3) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mWorkshopLevels(3).Maximum = 10000
        mWorkshopLevels(4) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mWorkshopLevels(4).Maximum = 10000


        mCapacities(0) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(1) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(2) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(3) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(4) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(5) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(6) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(7) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(8) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(9) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(10) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(11) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(12) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(13) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(14) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(15) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(16) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(17) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(18) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(19) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(20) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mCapacities(21) = New ProtectedLong("王国見聞録Ⅲ", 0, "")


        mSeed = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mSeedSalt = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mDebtPaidOff = New ProtectedLong("王国見聞録Ⅲ", 0, "")

        mQuestProgress(0) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(1) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(2) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(3) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(4) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(5) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(6) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(7) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(8) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(9) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(10) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(11) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(12) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(13) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mQuestProgress(14) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mSeasonRecords(0) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mSeasonRecords(1) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mSeasonRecords(2) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mSeasonRecords(3) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mSeasonRecords(4) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mSeasonRecords(5) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mRegionRecords(0) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mRegionRecords(1) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mRegionRecords(2) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mRegionRecords(3) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mRegionRecords(4) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mRegionRecords(5) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mRegionRecords(6) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mBestSeasonRecords(0) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mBestSeasonRecords(1) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mBestSeasonRecords(2) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mBestSeasonRecords(3) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mBestSeasonRecords(4) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mBestSeasonRecords(5) = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mUnlockedLate = New ProtectedLong("王国見聞録Ⅲ", 0, "")
        mEnded = New ProtectedLong("王国見聞録Ⅲ", 0, "")
    End Sub

    ''' <summary>
    ''' Sets every field to its starting value on the existing ProtectedLong objects: level 1,
    ''' climate 3 and everything else 0. It also empties the three lists and resets play time.
    ''' LoadSaveData calls it first, so fields missing from a shorter save keep these values.
    ''' </summary>
    Private Sub ResetAll()
        mTurns.SetValue(0)
        mEnergy.SetValue(0)
        mLevel.SetValue(1)
        mFame.SetValue(0)
        mLumber.SetValue(0)
        mHammers.SetValue(0)
        mClimate.SetValue(3)
        mGold.SetValue(0)
        mPlayTime.Reset()
        mCurrentIsland.SetValue(0)

        mUpgradeLevels(0).SetValue(0)
        mUpgradeLevels(1).SetValue(0)
        mUpgradeLevels(2).SetValue(0)
        mUpgradeLevels(3).SetValue(0)
        mUpgradeLevels(4).SetValue(0)
        mWorkshopLevels(0).SetValue(0)
        mWorkshopLevels(1).SetValue(0)
        mWorkshopLevels(2).SetValue(0)
        mWorkshopLevels(3).SetValue(0)
        mWorkshopLevels(4).SetValue(0)

        mCapacities(0).SetValue(0)
        mCapacities(1).SetValue(0)
        mCapacities(2).SetValue(0)
        mCapacities(3).SetValue(0)
        mCapacities(4).SetValue(0)
        mCapacities(5).SetValue(0)
        mCapacities(6).SetValue(0)
        mCapacities(7).SetValue(0)
        mCapacities(8).SetValue(0)
        mCapacities(9).SetValue(0)
        mCapacities(10).SetValue(0)
        mCapacities(11).SetValue(0)
        mCapacities(12).SetValue(0)
        mCapacities(13).SetValue(0)
        mCapacities(14).SetValue(0)
        mCapacities(15).SetValue(0)
        mCapacities(16).SetValue(0)
        mCapacities(17).SetValue(0)
        mCapacities(18).SetValue(0)
        mCapacities(19).SetValue(0)
        mCapacities(20).SetValue(0)
        mCapacities(21).SetValue(0)

        mSeed.SetValue(0)
        mSeedSalt.SetValue(0)
        mLoans.Clear()
        mDebtPaidOff.SetValue(0)
        mPurchases.Clear()

        mQuestProgress(0).SetValue(0)
        mQuestProgress(1).SetValue(0)
        mQuestProgress(2).SetValue(0)
        mQuestProgress(3).SetValue(0)
        mQuestProgress(4).SetValue(0)
        mQuestProgress(5).SetValue(0)
        mQuestProgress(6).SetValue(0)
        mQuestProgress(7).SetValue(0)
        mQuestProgress(8).SetValue(0)
        mQuestProgress(9).SetValue(0)
        mQuestProgress(10).SetValue(0)
        mQuestProgress(11).SetValue(0)
        mQuestProgress(12).SetValue(0)
        mQuestProgress(13).SetValue(0)
        mQuestProgress(14).SetValue(0)
        mSeasonRecords(0).SetValue(0)
        mSeasonRecords(1).SetValue(0)
        mSeasonRecords(2).SetValue(0)
        mSeasonRecords(3).SetValue(0)
        mSeasonRecords(4).SetValue(0)
        mSeasonRecords(5).SetValue(0)
        mRegionRecords(0).SetValue(0)
        mRegionRecords(1).SetValue(0)
        mRegionRecords(2).SetValue(0)
        mRegionRecords(3).SetValue(0)
        mRegionRecords(4).SetValue(0)
        mRegionRecords(5).SetValue(0)
        mRegionRecords(6).SetValue(0)
        mBestSeasonRecords(0).SetValue(0)
        mBestSeasonRecords(1).SetValue(0)
        mBestSeasonRecords(2).SetValue(0)
        mBestSeasonRecords(3).SetValue(0)
        mBestSeasonRecords(4).SetValue(0)
        mBestSeasonRecords(5).SetValue(0)
        mSeasonHistory.Clear()

        mUnlockedLate.SetValue(0)
        mEnded.SetValue(0)
    End Sub

    ''' <summary>
    ''' Writes 84 fields in a fixed order joined by '/'; fields 44, 46 and 81 each hold one list
    ''' with items joined by ':'. LoadSaveData reads the same positions, so a new field must be
    ''' appended at the end in both methods or older saves shift. Two loans whose Serialize texts
    ''' are a and b put "a:b" into field 44.
    ''' </summary>
    Public Function ToSaveData() As String
        Dim lReturn As String
        ' An upper bound of 83 gives 84 slots, indices 0 to 83.
        Dim lData(83) As String
        lData(0) = mTurns.GetValue
        lData(1) = mEnergy.GetValue
        lData(2) = mLevel.GetValue
        lData(3) = mFame.GetValue
        lData(4) = mLumber.GetValue
        lData(5) = mHammers.GetValue
        lData(6) = mClimate.GetValue
        lData(7) = mGold.GetValue
        ' Play time is saved as ElapsedTime text and read back with Parse.
        lData(8) = mPlayTime.ToText
        lData(9) = mCurrentIsland.GetValue

        lData(10) = mUpgradeLevels(0).GetValue
        lData(11) = mUpgradeLevels(1).GetValue
        lData(12) = mUpgradeLevels(2).GetValue
        lData(13) = mUpgradeLevels(3).GetValue
        lData(14) = mUpgradeLevels(4).GetValue
        lData(15) = mWorkshopLevels(0).GetValue
        lData(16) = mWorkshopLevels(1).GetValue
        lData(17) = mWorkshopLevels(2).GetValue
        lData(18) = mWorkshopLevels(3).GetValue
        lData(19) = mWorkshopLevels(4).GetValue

        lData(20) = mCapacities(0).GetValue
        lData(21) = mCapacities(1).GetValue
        lData(22) = mCapacities(2).GetValue
        lData(23) = mCapacities(3).GetValue
        lData(24) = mCapacities(4).GetValue
        lData(25) = mCapacities(5).GetValue
        lData(26) = mCapacities(6).GetValue
        lData(27) = mCapacities(7).GetValue
        lData(28) = mCapacities(8).GetValue
        lData(29) = mCapacities(9).GetValue
        lData(30) = mCapacities(10).GetValue
        lData(31) = mCapacities(11).GetValue
        lData(32) = mCapacities(12).GetValue
        lData(33) = mCapacities(13).GetValue
        lData(34) = mCapacities(14).GetValue
        lData(35) = mCapacities(15).GetValue
        lData(36) = mCapacities(16).GetValue
        lData(37) = mCapacities(17).GetValue
        lData(38) = mCapacities(18).GetValue
        lData(39) = mCapacities(19).GetValue
        lData(40) = mCapacities(20).GetValue
        lData(41) = mCapacities(21).GetValue

        lData(42) = mSeed.GetValue
        lData(43) = mSeedSalt.GetValue

        ' Each item is followed by ':' and the last separator is trimmed afterwards. An item whose
        ' Serialize text held ':' or '/' would split into extra parts on load.
        For Each cl As ResourceStats In mLoans
            Dim cActData As ResourceStats = cl
            lData(44) += cActData.Serialize & ":"
            cActData = Nothing
        Next
        lData(44) = CommonUtils.TrimLastChar(lData(44))
        lData(45) = mDebtPaidOff.GetValue

        ' Purchases go into field 46 the same way, in Collection order.
        For Each cl As EquipmentStats In mPurchases
            Dim cActData As EquipmentStats = cl
            lData(46) += cActData.Serialize & ":"
            cActData = Nothing
        Next
        lData(46) = CommonUtils.TrimLastChar(lData(46))

        lData(47) = mQuestProgress(0).GetValue
        lData(48) = mQuestProgress(1).GetValue
        lData(49) = mQuestProgress(2).GetValue
        lData(50) = mQuestProgress(3).GetValue
        lData(51) = mQuestProgress(4).GetValue
        lData(52) = mQuestProgress(5).GetValue
        lData(53) = mQuestProgress(6).GetValue
        lData(54) = mQuestProgress(7).GetValue
        lData(55) = mQuestProgress(8).GetValue
        lData(56) = mQuestProgress(9).GetValue
        lData(57) = mQuestProgress(10).GetValue
        lData(58) = mQuestProgress(11).GetValue
        lData(59) = mQuestProgress(12).GetValue
        lData(60) = mQuestProgress(13).GetValue
        lData(61) = mQuestProgress(14).GetValue

        lData(62) = mSeasonRecords(0).GetValue
        lData(63) = mSeasonRecords(1).GetValue
        lData(64) = mSeasonRecords(2).GetValue
        lData(65) = mSeasonRecords(3).GetValue
        lData(66) = mSeasonRecords(4).GetValue
        lData(67) = mSeasonRecords(5).GetValue

        lData(68) = mRegionRecords(0).GetValue
        lData(69) = mRegionRecords(1).GetValue
        lData(70) = mRegionRecords(2).GetValue
        lData(71) = mRegionRecords(3).GetValue
        lData(72) = mRegionRecords(4).GetValue
        lData(73) = mRegionRecords(5).GetValue
        lData(74) = mRegionRecords(6).GetValue

        lData(75) = mBestSeasonRecords(0).GetValue
        lData(76) = mBestSeasonRecords(1).GetValue
        lData(77) = mBestSeasonRecords(2).GetValue
        lData(78) = mBestSeasonRecords(3).GetValue
        lData(79) = mBestSeasonRecords(4).GetValue
        lData(80) = mBestSeasonRecords(5).GetValue

        ' History is saved newest first, the order SettleSeason keeps.
        For Each cl As ZoneStats In mSeasonHistory
            Dim cActData As ZoneStats = cl
            lData(81) += cActData.Serialize & ":"
            cActData = Nothing
        Next
        lData(81) = CommonUtils.TrimLastChar(lData(81))

        lData(82) = mUnlockedLate.GetValue
        lData(83) = mEnded.GetValue

        ' Join uses '/' here, and LoadSaveData splits on the same character.
        lReturn = Join(lData, "/")

        Return lReturn
    End Function

    ''' <summary>
    ''' Splits on '/' and restores each field only when the save has that many parts, so a save with
    ''' fewer fields loads with the rest at ResetAll values. CInt throws on a non-numeric field, and
    ''' Collection.Add throws on a repeated key. Either way, fields before the failure stay loaded.
    ''' </summary>
    Public Sub LoadSaveData(ByVal pData As String)
        Dim lData() As String = pData.Split("/")
        ' The reset must come first; without it, loaded loans, purchases and history would be
        ' added to the lists already held.
        ResetAll()

        If UBound(lData) >= 0 Then mTurns.SetValue(CInt(lData(0)))
        If UBound(lData) >= 1 Then mEnergy.SetValue(CInt(lData(1)))
        If UBound(lData) >= 2 Then mLevel.SetValue(CInt(lData(2)))
        If UBound(lData) >= 3 Then mFame.SetValue(CInt(lData(3)))
        If UBound(lData) >= 4 Then mLumber.SetValue(CInt(lData(4)))
        If UBound(lData) >= 5 Then mHammers.SetValue(CInt(lData(5)))
        If UBound(lData) >= 6 Then mClimate.SetValue(CInt(lData(6)))
        If UBound(lData) >= 7 Then mGold.SetValue(CInt(lData(7)))
        If UBound(lData) >= 8 Then mPlayTime.Parse(lData(8))
        If UBound(lData) >= 9 Then mCurrentIsland.SetValue(CInt(lData(9)))

        If UBound(lData) >= 10 Then mUpgradeLevels(0).SetValue(CInt(lData(10)))
        If UBound(lData) >= 11 Then mUpgradeLevels(1).SetValue(CInt(lData(11)))
        If UBound(lData) >= 12 Then mUpgradeLevels(2).SetValue(CInt(lData(12)))
        If UBound(lData) >= 13 Then mUpgradeLevels(3).SetValue(CInt(lData(13)))
        If UBound(lData) >= 14 Then mUpgradeLevels(4).SetValue(CInt(lData(14)))
        If UBound(lData) >= 15 Then mWorkshopLevels(0).SetValue(CInt(lData(15)))
        If UBound(lData) >= 16 Then mWorkshopLevels(1).SetValue(CInt(lData(16)))
        If UBound(lData) >= 17 Then mWorkshopLevels(2).SetValue(CInt(lData(17)))
        If UBound(lData) >= 18 Then mWorkshopLevels(3).SetValue(CInt(lData(18)))
        If UBound(lData) >= 19 Then mWorkshopLevels(4).SetValue(CInt(lData(19)))

        If UBound(lData) >= 20 Then mCapacities(0).SetValue(CInt(lData(20)))
        If UBound(lData) >= 21 Then mCapacities(1).SetValue(CInt(lData(21)))
        If UBound(lData) >= 22 Then mCapacities(2).SetValue(CInt(lData(22)))
        If UBound(lData) >= 23 Then mCapacities(3).SetValue(CInt(lData(23)))
        If UBound(lData) >= 24 Then mCapacities(4).SetValue(CInt(lData(24)))
        If UBound(lData) >= 25 Then mCapacities(5).SetValue(CInt(lData(25)))
        If UBound(lData) >= 26 Then mCapacities(6).SetValue(CInt(lData(26)))
        If UBound(lData) >= 27 Then mCapacities(7).SetValue(CInt(lData(27)))
        If UBound(lData) >= 28 Then mCapacities(8).SetValue(CInt(lData(28)))
        If UBound(lData) >= 29 Then mCapacities(9).SetValue(CInt(lData(29)))
        If UBound(lData) >= 30 Then mCapacities(10).SetValue(CInt(lData(30)))
        If UBound(lData) >= 31 Then mCapacities(11).SetValue(CInt(lData(31)))
        If UBound(lData) >= 32 Then mCapacities(12).SetValue(CInt(lData(32)))
        If UBound(lData) >= 33 Then mCapacities(13).SetValue(CInt(lData(33)))
        If UBound(lData) >= 34 Then mCapacities(14).SetValue(CInt(lData(34)))
        If UBound(lData) >= 35 Then mCapacities(15).SetValue(CInt(lData(35)))
        If UBound(lData) >= 36 Then mCapacities(16).SetValue(CInt(lData(36)))
        If UBound(lData) >= 37 Then mCapacities(17).SetValue(CInt(lData(37)))
        If UBound(lData) >= 38 Then mCapacities(18).SetValue(CInt(lData(38)))
        If UBound(lData) >= 39 Then mCapacities(19).SetValue(CInt(lData(39)))
        If UBound(lData) >= 40 Then mCapacities(20).SetValue(CInt(lData(40)))
        If UBound(lData) >= 41 Then mCapacities(21).SetValue(CInt(lData(41)))

        If UBound(lData) >= 42 Then mSeed.SetValue(CInt(lData(42)))
        If UBound(lData) >= 43 Then mSeedSalt.SetValue(CInt(lData(43)))

        ' An empty list field is skipped; splitting "" would give one empty item and build a
        ' ResourceStats from it.
        If UBound(lData) >= 44 AndAlso lData(44) <> "" Then
            Dim lCSVArray() As String = lData(44).Split(":")
            For i As Integer = 0 To lCSVArray.Length - 1
                Dim cAct As New ResourceStats("王国見聞録Ⅲ", lCSVArray(i))
                ' Keyed by FirstCount like AddLoan, so RepayLoan and ClearFinishedLoans can remove
                ' a loan by "ID" & FirstCount.
                mLoans.Add(cAct, "ID" & cAct.FirstCount)
            Next
        End If

        If UBound(lData) >= 45 Then mDebtPaidOff.SetValue(CInt(lData(45)))

        If UBound(lData) >= 46 AndAlso lData(46) <> "" Then
            Dim lCSVArray() As String = lData(46).Split(":")
            For i As Integer = 0 To lCSVArray.Length - 1
                Dim cAct As New EquipmentStats("王国見聞録Ⅲ", lCSVArray(i))
                ' Keyed by PrimaryValue, as AddPurchase does.
                mPurchases.Add(cAct, "ID" & cAct.PrimaryValue)
            Next
        End If

        If UBound(lData) >= 47 Then mQuestProgress(0).SetValue(CInt(lData(47)))
        If UBound(lData) >= 48 Then mQuestProgress(1).SetValue(CInt(lData(48)))
        If UBound(lData) >= 49 Then mQuestProgress(2).SetValue(CInt(lData(49)))
        If UBound(lData) >= 50 Then mQuestProgress(3).SetValue(CInt(lData(50)))
        If UBound(lData) >= 51 Then mQuestProgress(4).SetValue(CInt(lData(51)))
        If UBound(lData) >= 52 Then mQuestProgress(5).SetValue(CInt(lData(52)))
        If UBound(lData) >= 53 Then mQuestProgress(6).SetValue(CInt(lData(53)))
        If UBound(lData) >= 54 Then mQuestProgress(7).SetValue(CInt(lData(54)))
        If UBound(lData) >= 55 Then mQuestProgress(8).SetValue(CInt(lData(55)))
        If UBound(lData) >= 56 Then mQuestProgress(9).SetValue(CInt(lData(56)))
        If UBound(lData) >= 57 Then mQuestProgress(10).SetValue(CInt(lData(57)))
        If UBound(lData) >= 58 Then mQuestProgress(11).SetValue(CInt(lData(58)))
        If UBound(lData) >= 59 Then mQuestProgress(12).SetValue(CInt(lData(59)))
        If UBound(lData) >= 60 Then mQuestProgress(13).SetValue(CInt(lData(60)))
        If UBound(lData) >= 61 Then mQuestProgress(14).SetValue(CInt(lData(61)))

        If UBound(lData) >= 62 Then mSeasonRecords(0).SetValue(CInt(lData(62)))
        If UBound(lData) >= 63 Then mSeasonRecords(1).SetValue(CInt(lData(63)))
        If UBound(lData) >= 64 Then mSeasonRecords(2).SetValue(CInt(lData(64)))
        If UBound(lData) >= 65 Then mSeasonRecords(3).SetValue(CInt(lData(65)))
        If UBound(lData) >= 66 Then mSeasonRecords(4).SetValue(CInt(lData(66)))
        If UBound(lData) >= 67 Then mSeasonRecords(5).SetValue(CInt(lData(67)))

        If UBound(lData) >= 68 Then mRegionRecords(0).SetValue(CInt(lData(68)))
        If UBound(lData) >= 69 Then mRegionRecords(1).SetValue(CInt(lData(69)))
        If UBound(lData) >= 70 Then mRegionRecords(2).SetValue(CInt(lData(70)))
        If UBound(lData) >= 71 Then mRegionRecords(3).SetValue(CInt(lData(71)))
        If UBound(lData) >= 72 Then mRegionRecords(4).SetValue(CInt(lData(72)))
        If UBound(lData) >= 73 Then mRegionRecords(5).SetValue(CInt(lData(73)))
        If UBound(lData) >= 74 Then mRegionRecords(6).SetValue(CInt(lData(74)))

        If UBound(lData) >= 75 Then mBestSeasonRecords(0).SetValue(CInt(lData(75)))
        If UBound(lData) >= 76 Then mBestSeasonRecords(1).SetValue(CInt(lData(76)))
        If UBound(lData) >= 77 Then mBestSeasonRecords(2).SetValue(CInt(lData(77)))
        If UBound(lData) >= 78 Then mBestSeasonRecords(3).SetValue(CInt(lData(78)))
        If UBound(lData) >= 79 Then mBestSeasonRecords(4).SetValue(CInt(lData(79)))
        If UBound(lData) >= 80 Then mBestSeasonRecords(5).SetValue(CInt(lData(80)))

        If UBound(lData) >= 81 AndAlso lData(81) <> "" Then
            Dim lCSVArray() As String = lData(81).Split(":")
            For i As Integer = 0 To lCSVArray.Length - 1
                Dim cAct As New ZoneStats("王国見聞録Ⅲ", lCSVArray(i))
                ' History entries are keyed here by BaseLevel, the season number SettleSeason
                ' stamps on them.
                mSeasonHistory.Add(cAct, "ID" & cAct.BaseLevel)
            Next
        End If

        If UBound(lData) >= 82 Then mUnlockedLate.SetValue(CInt(lData(82)))
        If UBound(lData) >= 83 Then mEnded.SetValue(CInt(lData(83)))

    End Sub


    ''' <summary>
    ''' Adds pValue to the chosen lifetime total rather than replacing it; the enum value is the
    ''' array index. SpendEnergy accumulates TotalActionPowerUsed through this.
    ''' </summary>
    Public Sub SetRegionRecordByRegion(ByVal pIndex As GameLabels.LifetimeStat, ByVal pValue As Integer)
        mRegionRecords(pIndex).Increase(pValue)
    End Sub

    Public Function GetRegionRecordByRegion(ByVal pIndex As GameLabels.LifetimeStat) As Integer
        Return mRegionRecords(pIndex).GetValue
    End Function

    ''' <summary>
    ''' Adds to the chosen current-season metric; the enum value is the array index.
    ''' </summary>
    Public Sub SetSeasonRecordBySeason(ByVal pIndex As GameLabels.ReportMetric, ByVal pValue As Integer)
        mSeasonRecords(pIndex).Increase(pValue)
    End Sub

    Public Function GetSeasonRecordBySeason(ByVal pIndex As GameLabels.ReportMetric) As Integer
        Return mSeasonRecords(pIndex).GetValue
    End Function

    ''' <summary>
    ''' Closes a season. It pushes a snapshot of the six metrics into the history and announces each
    ''' metric that beat its best. It then raises those bests and zeroes every season metric. pGLCOM
    ''' gets the label lines and pGLNYUR the matching value lines, so both lists grow by the same
    ''' number of items.
    ''' </summary>
    Public Sub SettleSeason(ByRef pGLCOM As Collection, ByRef pGLNYUR As Collection)
        ' Dropping the fourth entry before inserting at the front keeps at most four past seasons,
        ' and the oldest is the one removed.
        If mSeasonHistory.Count > 3 Then mSeasonHistory.Remove(4)
        Dim lNewSisetu As New ZoneStats("王国見聞録Ⅲ")
        With lNewSisetu
            ' Season number from turns: Turns 40 gives 40 \ 8 + 1 = 6.
            .BaseLevel = Turns \ lDataMax + 1
            ' Count of the six-element array is 6, so the snapshot copies metrics 0 to 5.
            For i = 0 To mSeasonRecords.Count - 1
                lNewSisetu(i) = mSeasonRecords(i).GetValue
            Next
        End With
        mSeasonHistory.Add(lNewSisetu, Before:=1)

        Dim lRecordAnnounceUpdate As Boolean = False
        For i As Integer = 0 To mSeasonRecords.Count - 1
            If mBestSeasonRecords(i).GetValue < mSeasonRecords(i).GetValue Then
                ' A blank spacer line goes into both lists only before the first improved metric,
                ' so a season with no new best adds nothing.
                If lRecordAnnounceUpdate = False Then
                    lRecordAnnounceUpdate = True
                    Painter.AddTextItem(pGLCOM, "", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                    Painter.AddTextItem(pGLNYUR, "", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                End If
                Painter.AddTextItem(pGLCOM, Painter.Labels.ReportMetricLabel(i) & "の季節記録を更新", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                ' Shows the new value and its gain over the old best: best 300 and current 450
                ' give "450(+150)". This has to run before the best is overwritten on the next
                ' line.
                Painter.AddTextItem(pGLNYUR, mSeasonRecords(i).GetValue & "(+" & mSeasonRecords(i).GetValue - mBestSeasonRecords(i).GetValue & ")", -10000, "", "", 0, 0, 300, 20, StringAlignment.Near)
                mBestSeasonRecords(i).SetValue(mSeasonRecords(i).GetValue)
            End If
            ' Every metric is zeroed, improved or not, so the next season starts from 0.
            mSeasonRecords(i).SetValue(0)
        Next
    End Sub

    ''' <summary>
    ''' Lays out each current-season value and its best in four columns, then draws the history
    ''' below in a two-column grid.
    ''' </summary>
    Public Sub DrawSeasonSummary(ByRef pGLCOM As Collection, ByVal psx As Integer, ByVal psy As Integer)
        For i = 0 To mSeasonRecords.Count - 1
            ' Rows are 20 pixels apart. Labels sit at psx+380 and psx+740, with right-aligned
            ' values at psx+510 and psx+870.
            Painter.AddTextItem(pGLCOM, "今季節の" & Painter.Labels.ReportMetricLabel(i), -10000, "", "", psx + 10 + 370, psy + 10 + i * 20, 300, 20, StringAlignment.Near)
            Painter.AddTextItem(pGLCOM, mSeasonRecords(i).GetValue, -10000, "", "", psx + 10 + 500, psy + 10 + i * 20, 150, 20, StringAlignment.Far)
            Painter.AddTextItem(pGLCOM, Painter.Labels.ReportMetricLabel(i) & "最高記録", -10000, "", "", psx + 10 + 730, psy + 10 + i * 20, 300, 20, StringAlignment.Near)
            Painter.AddTextItem(pGLCOM, mBestSeasonRecords(i).GetValue, -10000, "", "", psx + 10 + 860, psy + 10 + i * 20, 150, 20, StringAlignment.Far)
        Next
        Dim lLoopNumber As Integer = 1
        For Each cl As ZoneStats In mSeasonHistory
            Dim lActKisetu As ZoneStats = cl
            ' Entry n goes to column (n-1) Mod 2 and row (n-1) \ 2, with columns 360 wide and rows
            ' 150 tall; the third entry lands at psx+380, psy+320.
            Dim lpsX As Integer = psx + 10 + 370 + ((lLoopNumber - 1) Mod 2) * 360
            Dim lpsY As Integer = psy + 170 + ((lLoopNumber - 1) \ 2) * 150
            For i = 0 To mSeasonRecords.Count - 1
                ' The loop number doubles as how many seasons ago the entry is, since the newest
                ' entry comes first.
                Painter.AddTextItem(pGLCOM, lLoopNumber & "季節前の" & Painter.Labels.ReportMetricLabel(i), -10000, "", "", lpsX, lpsY + i * 20, 300, 20, StringAlignment.Near)
                Painter.AddTextItem(pGLCOM, lActKisetu(i), -10000, "", "", lpsX + 130, lpsY + i * 20, 150, 20, StringAlignment.Far)
            Next
            lLoopNumber += 1
        Next
    End Sub

    Public Function GetPurchaseCount() As Integer
        Return mPurchases.Count
    End Function

    ''' <summary>
    ''' Records one lottery ticket. PrimaryValue is the next number 1, 2, 3 and so on, and the
    ''' numbers in pData are copied in order. It charges 100 gold through Painter.CompanyState.
    ''' </summary>
    Public Sub AddPurchase(ByVal pData() As Integer)
        Dim cNew As New EquipmentStats("王国見聞録Ⅲ")
        With cNew
            ' Count + 1 gives distinct keys because tickets are only ever added one by one, and
            ' ProcessTurn clears the whole list at once.
            .PrimaryValue = mPurchases.Count + 1
            For i As Integer = 0 To pData.Count - 1
                cNew(i) = pData(i)
            Next
        End With
        mPurchases.Add(cNew, "ID" & cNew.PrimaryValue)

        Painter.CompanyState.RemoveGold(100)
    End Sub

    ''' <summary>
    ''' Returns the first three numbers of the ticket at 1-based Collection position pIndex. A
    ''' failed lookup is swallowed and the unread numbers stay 0, so a position past the end returns
    ''' three zeros.
    ''' </summary>
    Public Function GetPurchaseNumbers(ByVal pIndex As Integer) As Integer()
        Dim lReturn(2) As Integer
        Try
            Dim cAct As EquipmentStats = mPurchases(pIndex)
            For i = 0 To 2
                lReturn(i) = cAct(i)
            Next
        Catch ex As Exception
        End Try
        Return lReturn
    End Function

    ''' <summary>
    ''' Opens a loan sized by step pGanWari and the current Level and pays the principal out as
    ''' gold. The ID is the lowest of 1 to 10 not in use, and stays 0 when all ten are taken. With
    ''' step 0 at Level 3: FifthCount 2, FourthCount 6000, ThirdCount 6000 × 1.1 / 2 = 3300.
    ''' </summary>
    Public Sub AddLoan(ByVal pGanWari As Integer)
        Dim cNew As New ResourceStats("王国見聞録Ⅲ")
        Dim lNewID As Integer = 0
        For i = 1 To 10
            Dim lExists As Boolean = False
            For Each cl As ResourceStats In mLoans
                Dim cActSaimu As ResourceStats = cl
                If cActSaimu.FirstCount = i Then
                    lExists = True
                    Exit For
                End If
            Next
            If lExists = False Then
                lNewID = i
                Exit For
            End If
        Next
        With cNew
            .FirstCount = lNewID
            .SecondCount = 0
            .FifthCount = pGanWari + 2
            ' Principal grows with step and level: step 1 at Level 3 gives 2 × 2000 × 3 = 12000.
            .FourthCount = (pGanWari + 1) * 2000 * Level
            ' Principal plus (step+1) × 10% is split over FifthCount parts: 12000 × 1.2 / 3 = 4800
            ' for step 1. CalculateScore and BuildReport sum this value over all loans.
            .ThirdCount = .FourthCount * (1 + ((pGanWari + 1) * 10 / 100)) / (pGanWari + 2)
            AddGold(.FourthCount)
        End With
        mLoans.Add(cNew, "ID" & lNewID)
    End Sub

    Public Function GetLoanCount() As Integer
        Return mLoans.Count
    End Function

    ''' <summary>
    ''' Builds the repayment menu as Rows of text, ID and amount. The row for the fixed debt carries
    ''' ID 100 and 1,000,000 and appears only while that debt is unpaid; RepayLoan reads 100 as that
    ''' debt.
    ''' </summary>
    Public Function GetLoanOptions() As Microsoft.VisualBasic.Collection
        Dim lReturn As New Collection

        If HasPaidOffDebt = False Then
            Dim cUnchi As New Row(2)
            With cUnchi
                .SetText(0, "")
                .SetText(1, 100)
                .SetText(2, 1000000)
            End With
            lReturn.Add(cUnchi)
        End If

        For Each cl As ResourceStats In mLoans
            Dim cSaimu As ResourceStats = cl
            With cSaimu
                ' Remaining balance is principal × 1.1 / FifthCount for each part left, truncated.
                ' FourthCount 6000, FifthCount 2 and SecondCount 1 give Fix(6000 × 1.1 / 2 × 1) =
                ' 3300. RepayLoan repeats this expression, so the two must change together.
                Dim lGanzaiWaributy As Integer = Fix(.FourthCount * 1.1 / .FifthCount * (.FifthCount - .SecondCount))
                Dim cSaimuGanziwari As New Row(2)
                cSaimuGanziwari.SetText(0, "一括で残りの借金" & lGanzaiWaributy & "Jを払う")
                cSaimuGanziwari.SetText(1, .FirstCount)
                cSaimuGanziwari.SetText(2, lGanzaiWaributy)
                lReturn.Add(cSaimuGanziwari)
            End With
        Next
        Return lReturn
    End Function

    ''' <summary>
    ''' Pays one menu item from GetLoanOptions by ID and returns the gold taken, or 0 when nothing
    ''' was paid. ID 100 pays the fixed debt, but only if Painter.CompanyState holds at least
    ''' 1,000,000. Any other ID pays that loan's remaining balance and removes it. An unknown ID
    ''' returns 0.
    ''' </summary>
    Public Function RepayLoan(ByVal pGanzaiwariIndex As Integer) As Integer
        Dim lReturn As Integer = 0
        If pGanzaiwariIndex = 100 Then
            If Painter.CompanyState.Gold >= 1000000 Then
                RemoveGold(1000000)
                HasPaidOffDebt = True
                lReturn = 1000000
            End If
        Else
            For Each cl As ResourceStats In mLoans
                Dim cSaimu As ResourceStats = cl
                With cSaimu
                    If .FirstCount = pGanzaiwariIndex Then
                        RemoveGold(Fix(.FourthCount * 1.1 / .FifthCount * (.FifthCount - .SecondCount)))
                        lReturn = Fix(.FourthCount * 1.1 / .FifthCount * (.FifthCount - .SecondCount))
                        mLoans.Remove("ID" & .FirstCount)
                    End If
                End With
            Next
        End If
        Return lReturn
    End Function

    ''' <summary>
    ''' Turns a quest's completion count into upgrade tier D and amount N. Counts 0 to 9 use tier
    ''' count \ 2 and alternate amounts 2 and 4, so count 3 gives tier 1, amount 4. From count 10
    ''' the tier stays 4 and the amount rises by 2 per step: 10 gives 6 and 11 gives 8.
    ''' </summary>
    Public Sub ComputeQuestCell(ByVal pNum As Integer, ByRef prRerankD As Integer, ByRef prRerankN As Integer)
        prRerankD = pNum \ 2
        If prRerankD <= 4 Then
            prRerankN = ((pNum Mod 2) + 1) * 2
        Else
            prRerankD = 4
            prRerankN = ((pNum - 9) * 2) + 4
        End If
    End Sub

    ''' <summary>
    ''' Prices the next completion of quest pReigaiB in upgrade tiers. If that tier holds enough, it
    ''' pays and raises both capacity slot pReigaiB and the quest count by one; otherwise nothing
    ''' changes. The same index selects the quest counter and the capacity slot.
    ''' </summary>
    Public Sub CompleteQuest(ByVal pReigaiB As Integer)
        Dim lNextD As Integer = 0
        Dim lNextN As Integer = 0
        ' The count before the increment sets the price, so the first completion of any quest
        ' costs 2 from tier 0.
        ComputeQuestCell(GetQuestProgress(pReigaiB), lNextD, lNextN)
        If Me(lNextD) >= lNextN Then
            RemoveUpgradeLevel(lNextD, lNextN)
            AddCapacity(pReigaiB, 1)
            mQuestProgress(pReigaiB).Increase(1)
        End If
    End Sub

    ''' <summary>
    ''' Trades upgrade tiers for gold. Indices 0 to 3 turn 3 of tier b into 1 of tier b+1, and
    ''' indices 4 to 7 turn 1 of tier b-3 back into 3 of tier b-4. Nothing changes unless both the
    ''' tier count and GetFacilityCost are covered. Index 5 needs 1 in tier 2 and 4000 gold and
    ''' gives 3 in tier 1.
    ''' </summary>
    Public Sub UpgradeFacility(ByVal pTatsujinB As Integer)
        Dim lNeedMoney As Integer = GetFacilityCost(pTatsujinB)
        If pTatsujinB < 4 Then
            If Me(pTatsujinB) >= 3 AndAlso Gold >= lNeedMoney Then
                RemoveUpgradeLevel(pTatsujinB, 3)
                AddUpgradeLevel(pTatsujinB + 1, 1)
                RemoveGold(lNeedMoney)
            End If
        Else
            If Me(pTatsujinB - 3) >= 1 AndAlso Gold >= lNeedMoney Then
                RemoveUpgradeLevel(pTatsujinB - 3, 1)
                AddUpgradeLevel(pTatsujinB - 4, 3)
                RemoveGold(lNeedMoney)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Upward trades cost (b+1)^2 × 1000 and reverse ones (b-3)^2 × 1000, so moving between tiers k
    ''' and k+1 costs (k+1)^2 × 1000 either way. Indices 2 and 6 both cost 9000. The Double from ^
    ''' is converted to Integer on assignment.
    ''' </summary>
    Public Function GetFacilityCost(ByVal pNum As Integer) As Integer
        Dim lReturn As Integer = 0
        If pNum < 4 Then
            lReturn = (((pNum + 1) ^ 2) * 1000)
        Else
            lReturn = (((pNum - 3) ^ 2) * 1000)

        End If
        Return lReturn
    End Function

    ''' <summary>
    ''' Same price table as GetFacilityCost, used for workshop trades.
    ''' </summary>
    Public Function GetWorkshopCost(ByVal pNum As Integer) As Integer
        Dim lReturn As Integer = 0
        If pNum < 4 Then
            lReturn = (((pNum + 1) ^ 2) * 1000)
        Else
            lReturn = (((pNum - 3) ^ 2) * 1000)
        End If
        Return lReturn
    End Function

    ''' <summary>
    ''' Works like UpgradeFacility, but on workshop tiers: 100 of a lower tier become 20 of the
    ''' next, and 20 of an upper tier become 100 of the one below. Index 0 with 100 in tier 0 and
    ''' 1000 gold gives 20 in tier 1.
    ''' </summary>
    Public Sub UpgradeWorkshop(ByVal pNum As Integer)
        Dim lNeedMoney As Integer = GetWorkshopCost(pNum)
        If pNum < 4 Then
            If GetWorkshopLevel(pNum) >= 100 AndAlso Gold >= lNeedMoney Then
                RemoveWorkshopLevel(pNum, 100)
                AddWorkshopLevel(pNum + 1, 20)
                RemoveGold(lNeedMoney)
            End If
        Else
            If GetWorkshopLevel(pNum - 3) >= 20 AndAlso Gold >= lNeedMoney Then
                RemoveWorkshopLevel(pNum - 3, 20)
                AddWorkshopLevel(pNum - 4, 100)
                RemoveGold(lNeedMoney)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Seed plus the salt that SpendEnergy raises within the turn.
    ''' </summary>
    Public Function GetSeedTotal() As Integer
        Dim lReturn As Integer = mSeed.GetValue + mSeedSalt.GetValue
        Return lReturn
    End Function

    ''' <summary>
    ''' Season 1 to 4, eight turns each, repeating every 32 turns: Turns 37 gives (37 \ 8) Mod 4 + 1
    ''' = 1.
    ''' </summary>
    Public Function GetSeasonIndex() As Integer
        Dim lReturn As Integer = (mTurns.GetValue \ 8) Mod 4 + 1
        Return lReturn
    End Function

    ''' <summary>
    ''' Position 1 to 8 inside the current season: Turns 37 gives 37 Mod 8 + 1 = 6. ProcessTurn
    ''' treats 1 as a season's first turn and BuildReport treats 8 as its last.
    ''' </summary>
    Public Function GetTurnOfYear() As Integer
        Dim lReturn As Integer = (mTurns.GetValue Mod 8 + 1)
        Return lReturn
    End Function

    ''' <summary>
    ''' Year from 32 turns each: Turns 37 gives 37 \ 32 + 1 = 2.
    ''' </summary>
    Public Function GetYear() As Integer
        Dim lReturn As Integer = (mTurns.GetValue \ 32 + 1)
        Return lReturn
    End Function

    ''' <summary>
    ''' Climate 3, the ResetAll value, and any value not listed give 1.
    ''' </summary>
    Public Function GetMoodMultiplier() As Double
        Dim lReturn As Double = 1
        Select Case mClimate.GetValue
            Case 1
                lReturn = 0.7

            Case 2
                lReturn = 0.85

            Case 4
                lReturn = 1.3

            Case 5
                lReturn = 1.6

            Case Else
                lReturn = 1

        End Select
        Return lReturn
    End Function

    ''' <summary>
    ''' Spending through here also adds 1 to SeedSalt and adds the amount to the lifetime
    ''' TotalActionPowerUsed total.
    ''' </summary>
    Public Sub SpendEnergy(ByVal pAddExp As Integer)
        RemoveEnergy(pAddExp)
        AddSeedSalt(1)
        SetRegionRecordByRegion(GameLabels.LifetimeStat.TotalActionPowerUsed, pAddExp)
    End Sub


    ''' <summary>
    ''' Caps energy at capacity slot 15 after adding: with a cap of 10 and energy 8, adding 5 gives
    ''' 10.
    ''' </summary>
    Public Sub RestoreEnergy(ByVal pAddExp As Integer)
        mEnergy.Increase(pAddExp)
        If mEnergy.GetValue > GetCapacity(15) Then mEnergy.SetValue(GetCapacity(15))
    End Sub

    ''' <summary>
    ''' Prices the next level as tier D = Level \ 5 and amount N. The base amount ((Level Mod 5)+1)
    ''' × 2 gets 2 × D extra for D 0 to 1, 3 for D 2 and D + 1 above. Level 7 gives tier 1, 6 + 2 =
    ''' 8; Level 12 gives tier 2, 6 + 3 = 9; Level 17 gives tier 3, 6 + 4 = 10.
    ''' </summary>
    Public Sub ComputeLevelBonus(ByRef prRerankD As Integer, ByRef prRerankN As Integer)
        prRerankD = Level \ 5
        prRerankN = ((Level Mod 5) + 1) * 2
        If prRerankD > 2 Then
            prRerankN += ((prRerankD - 1) * 3) - ((prRerankD - 2) * 2)
        ElseIf prRerankD = 2 Then
            prRerankN += (prRerankD * 2) - 1
        Else
            prRerankN += (prRerankD * 2)
        End If
    End Sub

    ''' <summary>
    ''' At Level 25 the tier is 5, which UpgradeLevel reads as 0, so the check below fails there.
    ''' </summary>
    Public Sub ApplyLevelBonus()
        Dim lNextD As Integer = 0
        Dim lNextN As Integer = 0
        ComputeLevelBonus(lNextD, lNextN)
        If Me(lNextD) >= lNextN Then
            RemoveUpgradeLevel(lNextD, lNextN)
            AddLevel(1)
        End If
    End Sub


    ''' <summary>
    ''' Starts a game from ResetAll values with a session start of Now, 1000 gold and a fresh seed.
    ''' </summary>
    Public Sub StartNewGame()
        ResetAll()
        CurrentIsland = 13
        mSessionStart = Now
        ' The cap must be raised before energy is filled from it, giving 10 energy at the start.
        AddCapacity(15, 10)
        mEnergy.Increase(GetCapacity(15))
        mGold.Increase(1000)
        ' Seed between 1 and 10,000,000, as asked of NextRandom.
        mSeed.SetValue(CommonUtils.NextRandom(1, 10000000))
    End Sub

    ''' <summary>
    ''' Sums the loans' ThirdCount values and three totals from Painter's world and fleet states.
    ''' While the fixed debt is unpaid it also adds year^2 × 100, which is 900 in year 3.
    ''' BuildReport reports the same parts separately.
    ''' </summary>
    Public Function CalculateScore() As Integer
        Dim lReturn As Integer = 0
        For Each cl As ResourceStats In mLoans
            Dim cSaimu As ResourceStats = cl
            lReturn += cSaimu.ThirdCount
        Next
        lReturn += Painter.WorldState.SumValue
        lReturn += Painter.FleetState.SumVesselValues
        lReturn += Painter.WorldState.SumMaterialYield

        If HasPaidOffDebt = False Then
            lReturn += GetYear() ^ 2 * 100
        End If
        Return lReturn
    End Function


    ''' <summary>
    ''' Calls Increase(1) on each loan and then removes, by key, every loan whose SecondCount equals
    ''' its FifthCount.
    ''' </summary>
    Public Sub ClearFinishedLoans()
        For Each cl As ResourceStats In mLoans
            Dim cSaimu As ResourceStats = cl
            With cSaimu
                .Increase(1)
                If .SecondCount = .FifthCount Then
                    mLoans.Remove("ID" & .FirstCount)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' True only when late content is unlocked, the game is not ended, the best value of season
    ''' metric 2 is at least 4,000,000, and Painter.Expedition reports a plot ready.
    ''' </summary>
    Public Function CanUnlockEnding() As Boolean
        Dim lReturn As Boolean = False
        If IsUnlockedLate = True AndAlso IsEnded = False Then
            If mBestSeasonRecords(2).GetValue >= 4000000 AndAlso Painter.Expedition.AnyPlotReady = True Then
                lReturn = True
            End If
        End If
        Return lReturn
    End Function

    ''' <summary>
    ''' First holds Energy × 50 whenever energy is positive, so 12 energy gives 600. The other parts
    ''' are filled only on the eighth turn of a season, from the same sources as CalculateScore.
    ''' </summary>
    Public Function BuildReport() As SextetStats
        Dim lReturn As New SextetStats("王国見聞録Ⅲ")
        If Energy > 0 Then lReturn.First = Energy * 50
        If GetTurnOfYear() = 8 Then
            With lReturn
                .Fourth = Painter.WorldState.SumValue
                .Sixth = Painter.WorldState.SumMaterialYield
                .Fifth = Painter.FleetState.SumVesselValues
                If HasPaidOffDebt = False Then
                    .Second = GetYear() ^ 2 * 100
                End If

                For Each cl As ResourceStats In mLoans
                    Dim cSaimu As ResourceStats = cl
                    .Third += cSaimu.ThirdCount
                Next
            End With
        End If
        Return lReturn
    End Function

    ''' <summary>
    ''' Advances one turn in a fixed order: new seed and zero salt, turn plus one, fame zeroed. On a
    ''' season's first turn it then draws against any tickets and clears them. After that it refills
    ''' energy to the cap and runs the optional auto-spend. Last comes the climate roll on a
    ''' season's first turn. The returned MixedStats carries the drawn numbers, prizes and texts,
    ''' the auto-spent amount and the old and new climate.
    ''' </summary>
    Public Function ProcessTurn(ByVal pReAddExp As Integer) As MixedStats
        Dim lReturn As New MixedStats("王国見聞録Ⅲ")

        'らっきー変数
        mSeed.SetValue(CommonUtils.NextRandom(1, 10000000))
        mSeedSalt.SetValue(0)
        AddTurns(1)
        Fame = 0


        ' The check runs after AddTurns, so the draw happens on the turn that enters a new season,
        ' and only when tickets exist.
        If GetTurnOfYear() = 1 AndAlso mPurchases.Count > 0 Then
            Dim lKaitouCount As Integer = 0
            ' Three numbers in 1 to 8 from the fresh seed. The pass below plus the final compare
            ' sorts them ascending: 7,5,2 becomes 5,7,2, then 5,2,7, then 2,5,7.
            Dim lIntArray() As Integer = CommonUtils.CreateRandomSample(3, 1, 8, Seed)
            For i = 0 To 1
                If lIntArray(i) > lIntArray(i + 1) Then
                    Dim lWork As Integer = lIntArray(i)
                    lIntArray(i) = lIntArray(i + 1)
                    lIntArray(i + 1) = lWork
                End If
            Next
            If lIntArray(0) > lIntArray(1) Then
                Dim lWork As Integer = lIntArray(0)
                lIntArray(0) = lIntArray(1)
                lIntArray(1) = lWork
            End If
            For i = 0 To 2
                lReturn(i) = lIntArray(i)
            Next

            Dim lLoopCount As Integer = 0
            For Each cl As EquipmentStats In mPurchases
                Dim cAct As EquipmentStats = cl
                Dim lHitNumber As Integer = 0
                Dim lResult As String = "購入番号 "
                ' Each of the ticket's three numbers is compared with all three drawn numbers, and
                ' every match adds a hit.
                For i = 0 To 2
                    lResult += "[" & cAct(i) & "]"
                    For ii = 0 To 2
                        If cAct(i) = lIntArray(ii) Then
                            lHitNumber += 1
                        End If
                    Next
                Next
                ' One hit pays 200, two pay 1000, three pay 5000 and none pays nothing; AddPrize
                ' accumulates over all tickets.
                Select Case lHitNumber
                    Case 1
                        lResult += " 1Hit 200J"
                        lReturn.AddPrize(200)

                    Case 2
                        lResult += " 2Hit 1000J"
                        lReturn.AddPrize(1000)

                    Case 3
                        lResult += " 3Hit 5000J"
                        lReturn.AddPrize(5000)

                End Select
                ' Only the first three tickets get a result text, though later tickets still add
                ' prizes.
                Select Case lLoopCount
                    Case 0
                        lReturn.Title = lResult

                    Case 1
                        lReturn.Subtitle = lResult

                    Case 2
                        lReturn.Note = lResult

                End Select
                lLoopCount += 1
            Next
            ' Tickets count for one draw only.
            mPurchases.Clear()
        End If

        ' Energy is set to the cap each turn, and any amount left from the last turn is replaced.
        mEnergy.SetValue(mCapacities(15).GetValue)

        If pReAddExp > 0 Then
            ' Auto-spend is a tenth of the energy times a tenth of pReAddExp, truncated and capped
            ' at the energy held: 50 energy and 20 give 5 × 2 = 10.
            Dim lAutoResearch As Integer = Fix((Energy / 10) * (pReAddExp / 10))
            If Energy < lAutoResearch Then lAutoResearch = Energy
            lReturn.Base = lAutoResearch
            SpendEnergy(lAutoResearch)
        End If

        If GetTurnOfYear() = 1 Then
            ' Penalty keeps the climate from before the roll, so the check below can restore it.
            lReturn.Penalty = Climate
            ' Only the first of the three numbers decides the change.
            Dim lIntArray() As Integer = CommonUtils.CreateRandomSample(3, 1, 100, Seed)
            Dim lChanged As Boolean = False
            Select Case Climate

                ' From Lowest: a roll up to 40 gives Bad, 71 to 80 gives Good, above 80 gives
                ' Normal, and 41 to 70 keeps it.
                Case GameLabels.QualityRank.Lowest
                    If lIntArray(0) <= 40 Then
                        Climate = GameLabels.QualityRank.Bad
                        lChanged = True
                    ElseIf lIntArray(0) > 70 Then
                        If lIntArray(0) <= 80 Then
                            Climate = GameLabels.QualityRank.Good
                            lChanged = True
                        Else
                            Climate = GameLabels.QualityRank.Normal
                            lChanged = True
                        End If
                    End If


                ' From Bad: up to 25 gives Lowest and 26 to 60 keeps it. 61 to 70 gives Good,
                ' exactly 80 gives Highest, and other rolls above 60 give Normal.
                Case GameLabels.QualityRank.Bad
                    If lIntArray(0) <= 25 Then
                        Climate = GameLabels.QualityRank.Lowest
                        lChanged = True
                    ElseIf lIntArray(0) > 60 Then
                        If lIntArray(0) <= 70 Then
                            Climate = GameLabels.QualityRank.Good
                            lChanged = True
                        ElseIf lIntArray(0) = 80 Then
                            Climate = GameLabels.QualityRank.Highest
                            lChanged = True
                        Else
                            Climate = GameLabels.QualityRank.Normal
                            lChanged = True
                        End If
                    End If


                ' From Normal: up to 50 keeps it. 51 to 70 gives Bad, 71 to 90 Good, 91 to 95
                ' Lowest and 96 or more Highest.
                Case GameLabels.QualityRank.Normal
                    If lIntArray(0) > 50 Then
                        If lIntArray(0) <= 70 Then
                            Climate = GameLabels.QualityRank.Bad
                            lChanged = True
                        ElseIf lIntArray(0) <= 90 Then
                            Climate = GameLabels.QualityRank.Good
                            lChanged = True
                        ElseIf lIntArray(0) <= 95 Then
                            Climate = GameLabels.QualityRank.Lowest
                            lChanged = True
                        Else
                            Climate = GameLabels.QualityRank.Highest
                            lChanged = True
                        End If
                    End If


                ' From Good: up to 30 gives Highest and 31 to 60 keeps it. 61 to 70 gives Bad, 71
                ' to 80 Lowest, and above 80 Normal.
                Case GameLabels.QualityRank.Good
                    If lIntArray(0) <= 30 Then
                        Climate = GameLabels.QualityRank.Highest
                        lChanged = True
                    ElseIf lIntArray(0) > 60 Then
                        If lIntArray(0) <= 70 Then
                            Climate = GameLabels.QualityRank.Bad
                            lChanged = True
                        ElseIf lIntArray(0) <= 80 Then
                            Climate = GameLabels.QualityRank.Lowest
                            lChanged = True
                        Else
                            Climate = GameLabels.QualityRank.Normal
                            lChanged = True
                        End If
                    End If

                ' From Highest: up to 40 gives Good, 41 to 70 keeps it, 71 to 80 gives Bad, and
                ' above 80 Normal.
                Case GameLabels.QualityRank.Highest
                    If lIntArray(0) <= 40 Then
                        Climate = GameLabels.QualityRank.Good
                        lChanged = True
                    ElseIf lIntArray(0) > 70 Then
                        If lIntArray(0) <= 80 Then
                            Climate = GameLabels.QualityRank.Bad
                            lChanged = True
                        Else
                            Climate = GameLabels.QualityRank.Normal
                            lChanged = True
                        End If
                    End If


                Case Else
            End Select

            If lChanged = True Then
                ' In years 1 and 2, and in years 18 to 20 while late content is locked, a move to
                ' Lowest or Bad is undone and counts as no change. Moves to other values still
                ' stand.
                If GetYear() < 3 OrElse (GetYear() >= 18 AndAlso GetYear() <= 20 AndAlso IsUnlockedLate = False) Then
                    Select Case Climate
                        Case GameLabels.QualityRank.Lowest, GameLabels.QualityRank.Bad
                            lChanged = False
                            Climate = lReturn.Penalty
                    End Select
                End If
            End If

            ' Bonus is set only when a change survived the check above.
            If lChanged = True Then
                lReturn.Bonus = Climate
            End If
        End If


        Return lReturn
    End Function

    ''' <summary>
    ''' LoadSaveData leaves mSessionStart alone; this and StartNewGame are what set it.
    ''' </summary>
    Public Sub ResetSessionTimer()
        mSessionStart = Now
    End Sub

    ''' <summary>
    ''' Formats a turn count as year, season label and turn, using the same arithmetic as GetYear,
    ''' GetSeasonIndex and GetTurnOfYear. "37" gives year 2, the first season label and turn 6.
    ''' pData is converted to Integer implicitly, so non-numeric text throws.
    ''' </summary>
    Public Function FormatDate(ByVal pData As String) As String
        Dim lNum As Integer = pData
        Dim lReturn As String = CStr(lNum \ 32 + 1) & "年目"
        Select Case ((lNum \ 8) Mod 4 + 1)
            Case 1 : lReturn &= "春"
            Case 2 : lReturn &= "夏"
            Case 3 : lReturn &= "秋"
            Case 4 : lReturn &= "冬"
        End Select
        lReturn = lReturn & ((lNum Mod 8 + 1)) & "turn"

        Return lReturn
    End Function

    ''' <summary>
    ''' Builds an 11-field line joined by '\': turns, gold, energy, island, the Painter.Finance
    ''' level sum, level, hammers, lumber, play time, current time and version text.
    ''' </summary>
    Public Function ToSummaryString() As String
        Dim lReturn As String
        Dim lData(10) As String
        lData(0) = mTurns.GetValue
        lData(1) = mGold.GetValue
        lData(2) = Energy
        lData(3) = CurrentIsland
        lData(4) = Painter.Finance.SumLevels
        lData(5) = Level
        lData(6) = Hammers
        lData(7) = Lumber

        ' Play time plus the seconds elapsed since the session start.
        lData(8) = mPlayTime.AddSeconds(DateDiff(Microsoft.VisualBasic.DateInterval.Second, mSessionStart, Now))
        lData(9) = Now.ToString("yyyy/MM/dd HH:mm:ss")
        lData(10) = AppHelpers.GetVersionText(False, False)

        lReturn = Join(lData, "\")
        ' Moving the session start to Now after reading it keeps the next call from counting the
        ' same seconds again.
        mSessionStart = Now

        Return lReturn
    End Function
End Class
