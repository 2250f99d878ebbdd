' Models one combatant on either team: its stats, equipment and strap bonuses, status flags and
' HP, plus the formulas by which it damages other Fighters. Every HP change goes through the HP
' property, which clamps the value, tracks knockout and low-HP state, raises events and adds up
' DamageReceived, which AddExperience later turns into extra MaxHP. Attacks roll raw damage,
' shrink it by the target's defence, then apply critical and status modifiers before subtracting
' it from the target's HP. Physical hits also build up the target's Burden, which NewTurnUpdate
' drains each turn along with poison and the timed statuses. ToFile and the BinaryReader
' constructor must read and write fields in the same order, in either the archival layout or the
' full in-progress layout.
Option Strict On

Namespace Island
<Serializable()> Public Class Fighter : Implements IFormattable

    ''' <summary>
    ''' Written only by the HP setter and the file constructor; they let the setter raise KOd, HPLow
    ''' and HPHigh once per crossing rather than on every change.
    ''' </summary>
    Private mHP As Int32, mKnockedOut As Boolean, mLowHP As Boolean
    Public MaxHP, Level As Int32
    Public Attack, Defense As Derivector
    Public DelAttack, DelDefense As DerivectorF
    Public SkillVigor, SkillStamina As Int32
    Public DelVigor, DelStamina As Int32
    ''' <summary>
    ''' Hit and evade sit on a 0..65535 scale: NextHitAttemptFails weighs Accuracy against 65536
    ''' minus the target's MyEvade, and a HitRatio of 65535 or more never misses outside Dizziness.
    ''' </summary>
    Public HitRatio, DelHitRatio, Evade, DelEvade As Int32
    Public Status As StatusEffects
    Public ExperienceStatus As Derivector
    ''' <summary>
    ''' Six elemental bytes in the order Fire, Ice, Thunder, Wind, Water, Earth, and 32
    ''' status-resistance bytes, of which indices 0, 1, 3 and 4 guard poison, sleep, stop and freeze
    ''' here.
    ''' </summary>
    Public ElemDef(5) As Byte, StatDef(31) As Byte
    Public MyHPLabel As Windows.Forms.Control, IdentificativeLabel As String
    ''' <summary>
    ''' Pending damage built up by incoming physical hits; NewTurnUpdate takes its X as hurt each
    ''' turn, and Restore, BattleVictoryRestore and Deburden zero it. It is in neither saved layout.
    ''' </summary>
    Private Burden As Derivector
    ''' <summary>
    ''' NextLevel counts down: AddExperience subtracts gained points and levels up once it reaches
    ''' zero or less.
    ''' </summary>
    Private Experience As Int32, NextLevel As Int32
    'now some properties for later saving purposes, and such.
    Public IDNumber As Int32
    Public Auxiliary As Int32
    Public OnGoodTeam As Boolean
    ''' <summary>
    ''' Eight slots, matching SkillsSize; ToFile and the file constructor move exactly eight
    ''' entries.
    ''' </summary>
    Public SkillList(7) As Skills
    Public Const SkillsSize As Int32 = 8

    ''' <summary>
    ''' Archival mode writes only the fighter's template, leaving out current HP, flags, experience,
    ''' status timers and equipment; the other mode writes the full running state. Field order must
    ''' match the BinaryReader constructor exactly, since the stream carries no tags.
    ''' </summary>
    Public Overloads Sub ToFile(ByRef BW As System.IO.BinaryWriter, ByVal ArchivalWrite As Boolean)
        If ArchivalWrite Then
            BW.Write(Level)
            BW.Write(MaxHP)
            Attack.ToFile(BW)
            DelAttack.ToFile(BW)
            Defense.ToFile(BW)
            DelDefense.ToFile(BW)
            BW.Write(HitRatio)
            BW.Write(DelHitRatio)
            BW.Write(Evade)
            BW.Write(DelEvade)
            BW.Write(SkillVigor)
            BW.Write(SkillStamina)
            BW.Write(DelVigor)
            BW.Write(DelStamina)
            ExperienceStatus.ToFile(BW)
            BW.Write(IdentificativeLabel.PadRight(16, " "c)) 'Note, cannot abide identificativelabels over 16 chars
            BW.Write(IDNumber)
            BW.Write(OnGoodTeam)
            BW.Write(Auxiliary)
            BW.Write(mSpeed)
            For c As Int32 = 0 To 7
                ' Enums are stored as their Int32 values.
                BW.Write(CType(SkillList(c), Int32))
            Next
            BW.Write(CType(Status, Int32))
            BW.Write(ElemDef)
            BW.Write(StatDef)

        Else
            BW.Write(Level)
            BW.Write(mHP)
            BW.Write(MaxHP)
            BW.Write(mKnockedOut)
            BW.Write(mLowHP)
            BW.Write(Experience)
            BW.Write(NextLevel)
            Attack.ToFile(BW)
            DelAttack.ToFile(BW)
            Defense.ToFile(BW)
            DelDefense.ToFile(BW)
            BW.Write(HitRatio)
            BW.Write(DelHitRatio)
            BW.Write(Evade)
            BW.Write(DelEvade)
            BW.Write(SkillVigor)
            BW.Write(SkillStamina)
            BW.Write(DelVigor)
            BW.Write(DelStamina)
            ExperienceStatus.ToFile(BW)
            BW.Write(IdentificativeLabel.PadRight(16, " "c)) 'Note, cannot abide identificativelabels over 16 chars
            BW.Write(IDNumber)
            BW.Write(OnGoodTeam)
            BW.Write(Auxiliary)
            BW.Write(mSpeed)
            For c As Int32 = 0 To 7
                BW.Write(CType(SkillList(c), Int32))
            Next
            BW.Write(CType(Status, Int32))
            BW.Write(ElemDef)
            BW.Write(StatDef)
            ' Sleepiness and Stoptime are not saved, so a reloaded instance's counts start from 0.
            BW.Write(Thawtime)
            BW.Write(Antidotetime)
            BW.Write(DamageReceived)
            BW.Write(CType(Weapon, Int32))
            WeaponAtk.ToFile(BW)
            BW.Write(CType(Armor, Int32))
            ArmorDef.ToFile(BW)
            BW.Write(CType(Strap, Int32))
            BW.Write(StrapVigor)
            BW.Write(StrapStamina)
            BW.Write(StrapEvade)
            BW.Write(StrapHitRatio)
            BW.Write(StrapSpeed)
            BW.Write(StrapElemDef)
            BW.Write(StrapStatDef)
        End If
    End Sub
    ''' <summary>
    ''' Reads exactly what ToFile wrote for the same flag. The archival branch then derives
    ''' NextLevel from ExperienceStatus.X, neutralises the strap and calls Restore for full HP and
    ''' no Burden; the full branch restores every saved field as stored.
    ''' </summary>
    Public Sub New(ByRef BR As System.IO.BinaryReader, ByVal ArchivalRead As Boolean)
        If ArchivalRead Then
            Level = BR.ReadInt32
            MaxHP = BR.ReadInt32
            Attack = New Derivector(BR)
            DelAttack = New DerivectorF(BR)
            Defense = New Derivector(BR)
            DelDefense = New DerivectorF(BR)
            HitRatio = BR.ReadInt32
            DelHitRatio = BR.ReadInt32
            Evade = BR.ReadInt32
            DelEvade = BR.ReadInt32
            SkillVigor = BR.ReadInt32
            SkillStamina = BR.ReadInt32
            DelVigor = BR.ReadInt32
            DelStamina = BR.ReadInt32
            ExperienceStatus = New Derivector(BR)
            Dim Temp As Byte
            ' Consumes the one-byte length prefix that BinaryWriter.Write(String) puts before the
            ' padded 16-character label, so ReadChars(16) starts on the text.
            Temp = BR.ReadByte
            IdentificativeLabel = New String(BR.ReadChars(16))
            IDNumber = BR.ReadInt32
            OnGoodTeam = BR.ReadBoolean
            Auxiliary = BR.ReadInt32
            mSpeed = BR.ReadInt32
            For c As Int32 = 0 To 7
                SkillList(c) = CType(BR.ReadInt32, Skills)
            Next
            Status = CType(BR.ReadInt32, StatusEffects)
            ElemDef = BR.ReadBytes(6)
            StatDef = BR.ReadBytes(32)
            NextLevel = ExperienceStatus.X
            ResetStrap()
            Restore()
        Else
            Level = BR.ReadInt32
            mHP = BR.ReadInt32
            MaxHP = BR.ReadInt32
            mKnockedOut = BR.ReadBoolean
            mLowHP = BR.ReadBoolean
            Experience = BR.ReadInt32
            NextLevel = BR.ReadInt32
            Attack = New Derivector(BR)
            DelAttack = New DerivectorF(BR)
            Defense = New Derivector(BR)
            DelDefense = New DerivectorF(BR)
            HitRatio = BR.ReadInt32
            DelHitRatio = BR.ReadInt32
            Evade = BR.ReadInt32
            DelEvade = BR.ReadInt32
            SkillVigor = BR.ReadInt32
            SkillStamina = BR.ReadInt32
            DelVigor = BR.ReadInt32
            DelStamina = BR.ReadInt32
            ExperienceStatus = New Derivector(BR)
            Dim Temp As Byte
            Temp = BR.ReadByte
            IdentificativeLabel = New String(BR.ReadChars(16))
            IDNumber = BR.ReadInt32
            OnGoodTeam = BR.ReadBoolean
            Auxiliary = BR.ReadInt32
            mSpeed = BR.ReadInt32
            For c As Int32 = 0 To 7
                SkillList(c) = CType(BR.ReadInt32, Skills)
            Next
            Status = CType(BR.ReadInt32, StatusEffects)
            ElemDef = BR.ReadBytes(6)
            StatDef = BR.ReadBytes(32)
            Thawtime = BR.ReadInt32
            Antidotetime = BR.ReadInt32
            DamageReceived = BR.ReadInt32
            Weapon = CType(BR.ReadInt32, InvItemTypes)
            WeaponAtk = New Derivector(BR)
            Armor = CType(BR.ReadInt32, InvItemTypes)
            ArmorDef = New Derivector(BR)
            Strap = CType(BR.ReadInt32, InvItemTypes)
            StrapVigor = BR.ReadInt32
            StrapStamina = BR.ReadInt32
            StrapEvade = BR.ReadInt32
            StrapHitRatio = BR.ReadInt32
            StrapSpeed = BR.ReadInt32
            StrapElemDef = BR.ReadBytes(6)
            StrapStatDef = BR.ReadBytes(32)
        End If
        CounteringTarget = -1
    End Sub
    ''' <summary>
    ''' Builds a fighter at full HP with a neutral strap; it does not call Restore, so Burden keeps
    ''' its default.
    ''' </summary>
    Public Sub New(ByVal Level As Int32, ByVal MaxHP As Int32, ByVal Attack As Derivector, ByVal DelAttack As DerivectorF, ByVal Defense As Derivector, _
                   ByVal DelDefense As DerivectorF, ByVal Hit As Int32, ByVal DelHit As Int32, ByVal Eva As Int32, ByVal DelEva As Int32, ByVal Vigor As Int32, ByVal _
                   Stamina As Int32, ByVal DVig As Int32, ByVal DStamina As Int32, ByVal ExpState As Derivector, ByVal IdLabel() As Char, ByVal IDNum As Int32, _
                   ByVal OnGoodTeam As Boolean, ByVal Aux As Int32, ByVal Speed As Int32, ByVal Skillz() As Int32, _
                   ByVal Status As StatusEffects, ByVal ElemDefs As Byte(), ByVal StatDefs As Byte())
        Me.Level = Level : Me.MaxHP = MaxHP : Me.Attack = Attack : Me.DelAttack = DelAttack : Me.Defense = Defense : Me.DelDefense = DelDefense
        mHP = MaxHP
        HitRatio = Hit : DelHitRatio = DelHit : Evade = Eva : DelEvade = DelEva : SkillVigor = Vigor : SkillStamina = Stamina : DelVigor = DVig : DelStamina = DStamina
        ' A label over 16 characters keeps only its first 16 (a 20-character name loses 4), so
        ' ToFile's padding reads back whole.
        If IdLabel.Length > 16 Then ReDim Preserve IdLabel(15)
        IdentificativeLabel = New String(IdLabel)
        ' NextLevel starts at ExpState.X, which AddExperience then counts down.
        IDNumber = IDNum : Me.OnGoodTeam = OnGoodTeam : ExperienceStatus = ExpState : NextLevel = ExpState.X : Auxiliary = Aux : mSpeed = Speed
        SkillList = CType(Skillz, Skills()) : Me.Status = Status
        ElemDef = ElemDefs : StatDef = StatDefs : CounteringTarget = -1
        ResetStrap()
    End Sub

    ''' <summary>
    ''' HPLow and HPHigh fire when HP crosses the MaxHP\5 line downward or upward; LevelUp comes
    ''' from AddExperience and DodgedAttack from MissMe.
    ''' </summary>
    Public Event HPLow As HPLowEventHandler
    Public Event HPHigh As HPHighEventHandler
    Public Event LevelUp As System.EventHandler
    Public Event DodgedAttack As System.EventHandler

    Public Property HP() As Int32
        Get
            Return mHP
        End Get
        Set(ByVal Value As Int32)
            ' Dfs is old minus requested value, so positive means damage; it is what HPChanged
            ' receives.
            Dim Dfs As Int32 = mHP - Value
            ' Reaching 0 knocks out the fighter; KOd and HPChanged fire only on the first
            ' knockout, and later hits on a downed fighter raise nothing.
            If Value <= 0 Then
                mHP = 0
                If Not mKnockedOut Then
                    mKnockedOut = True : RaiseEvent KOd(Me, New System.EventArgs)
                    OnHPChanged(Dfs)
                End If
                mLowHP = True
            ElseIf mKnockedOut Then
                mHP = 0
            ElseIf Value <= MaxHP \ 5 Then
                If Not mLowHP Then mLowHP = True : RaiseEvent HPLow(Me, New EventArgs)
                If mHP <> Value Then
                    mHP = Value
                    OnHPChanged(Dfs)
                End If
            ElseIf Value > MaxHP Then
                If mLowHP Then mLowHP = False : RaiseEvent HPHigh(Me, New EventArgs)
                If mHP < MaxHP Then
                    mHP = MaxHP
                    OnHPChanged(Dfs)
                End If
            Else
                If mLowHP Then mLowHP = False : RaiseEvent HPHigh(Me, New EventArgs)
                If mHP <> Value Then
                    mHP = Value
                    OnHPChanged(Dfs)
                End If
            End If
        End Set
    End Property
    Private mSpeed As Int32
    Public Property Speed() As Int32
        Get
            ' Slowed forces speed 1, strap bonus included.
            If (Status And StatusEffects.Slowed) = StatusEffects.Slowed Then
                Return 1
            Else : Return mSpeed + StrapSpeed : End If
        End Get
        Set(ByVal Value As Int32)
            mSpeed = Value
        End Set
    End Property
    Public Property MyExperience() As Int32
        Get
            Return Experience
        End Get
        Set(ByVal Value As Int32)
            Experience = Value
        End Set
    End Property
    Public ReadOnly Property KnockedOut() As Boolean
        Get
            Return mKnockedOut
        End Get
    End Property
    Public ReadOnly Property LowHP() As Boolean
        Get
            Return mLowHP
        End Get
    End Property
    Public ReadOnly Property ToNextLevel() As Int32
        Get
            Return NextLevel
        End Get
    End Property
    ''' <summary>
    ''' True under sleep, stop, freeze, paralysis or knockout; Slowed and other statuses still allow
    ''' action.
    ''' </summary>
    Public ReadOnly Property CantMove() As Boolean
        Get
            Return (((Status And StatusEffects.Asleep) = StatusEffects.Asleep) OrElse ((Status And StatusEffects.Stopped) = StatusEffects.Stopped) OrElse _
                ((Status And StatusEffects.Frozen) = StatusEffects.Frozen) OrElse ((Status And StatusEffects.Paralyzed) = StatusEffects.Paralyzed) OrElse KnockedOut)
        End Get
    End Property
    Public ReadOnly Property Offense() As Derivector
        Get
            Dim Temp As Derivector = Attack
            Temp.Add(Me.WeaponAtk)
            Return Temp
        End Get
    End Property
    Public ReadOnly Property Accuracy() As Int32
        Get
            ' With a weapon whose A is above 0, HitRatio*4 - HitRatio triples accuracy: 10000
            ' becomes 30000.
            If WeaponAtk.A > 0 Then Return (Me.HitRatio << 2) - HitRatio Else Return Me.HitRatio
        End Get
    End Property
    Public ReadOnly Property Defensev() As Derivector
        Get
            Dim Temp As Derivector = Defense
            Temp.Add(ArmorDef)
            Return Temp
        End Get
    End Property
    Public ReadOnly Property MyVigor() As Int32
        Get
            Return SkillVigor + StrapVigor
        End Get

    End Property
    Public ReadOnly Property MyStamina() As Int32
        Get
            Return SkillStamina + StrapStamina
        End Get
    End Property
    Public ReadOnly Property MyEvade() As Int32
        Get
            Return Evade + StrapEvade
        End Get
    End Property
    Public Event HPChanged As HPChangedEventHandler
    Public Event CriticalHit As CriticalHitEventHandler
    Public Event KOd As KOdEventHandler
    ''' <summary>
    ''' Only positive differences add to DamageReceived, which AddExperience turns into extra MaxHP.
    ''' A bound label shows the new HP.
    ''' </summary>
    Protected Sub OnHPChanged(ByVal DMG As Int32)
        If DMG > 0 Then DamageReceived += DMG
        RaiseEvent HPChanged(Me, New HPDiffEventArgs(DMG))
        If MyHPLabel IsNot Nothing Then MyHPLabel.Text = mHP.ToString("G")
    End Sub
    ''' <summary>
    ''' Returns True on a miss and then has the target raise DodgedAttack. Accuracy 40000 against
    ''' MyEvade 16384 gives 40000*49152&gt;&gt;16 = 30000, so a roll of 0..65534 above 30000 misses,
    ''' about 54% of the time; CLng keeps the product from overflowing Int32.
    ''' </summary>
    Public Function NextHitAttemptFails(ByVal Target As Fighter, ByVal Ri As Random) As Boolean
        Dim MyRes As Boolean
        If (Status And StatusEffects.Dizziness) = StatusEffects.Dizziness Then
            ' Addition binds before the shift here, so this is a shift by 17, which halves the
            ' threshold. A roll above it misses, as in the branch below.
            MyRes = Ri.Next(65535) > (Me.Accuracy * CLng(65536 - Target.MyEvade)) >> 16 + 1
        Else
            ' CBool(If(...,0,1)) turns a hit into False and a miss into True.
            MyRes = CBool(If(Me.HitRatio >= 65535 OrElse Ri.Next(65535) <= (Me.Accuracy * CLng(65536 - Target.MyEvade)) >> 16, 0, 1))
        End If
        If MyRes Then Target.MissMe()
        Return MyRes
    End Function
    ''' <summary>
    ''' Sums Count rolls, each from 1 to Offense.X*4 - 1 since Random.Next excludes its upper bound:
    ''' Offense.X 10 gives 1..39 per hit.
    ''' </summary>
    Private Function MakeHit(ByVal Count As Int32, ByVal Ri As Random) As Int32
        Dim Returned As Int32, I As Int32
        For I = 1 To Count
            Returned += Ri.Next(1, Me.Offense.X << 2)
        Next
        Return Returned
    End Function
    ''' <summary>
    ''' Raises raw damage to a power between 1 and 0 set by defence X on 0..65535: X 0 leaves it
    ''' unchanged, X 65535 gives 1, X 32768 turns 1000 into about 564. Weakpoint skips the
    ''' reduction.
    ''' </summary>
    Private Function ToDamage(ByVal Atk As Int32, ByVal Target As Fighter) As Double
        If (Target.Status And StatusEffects.Weakpoint) = StatusEffects.Weakpoint Then
            Return Atk
        Else
            Return Atk ^ ((1 - CDbl(Target.Defensev.X) / 65535.0R) ^ (1 / 8))
        End If
    End Function
    ''' <summary>
    ''' Same curve as ToDamage, driven by the target's MyStamina.
    ''' </summary>
    Private Function ToDamageNonPhysic(ByVal Atk As Int32, ByVal Target As Fighter) As Double
        If (Target.Status And StatusEffects.Weakpoint) = StatusEffects.Weakpoint Then
            Return Atk
        Else
            Return Atk ^ ((1 - CDbl(Target.MyStamina) / 65535.0R) ^ (1 / 8))
        End If
    End Function
    ''' <summary>
    ''' One chance in eight to multiply damage by 1.8 and have the target raise CriticalHit.
    ''' </summary>
    Private Function TryCriticalHit(ByVal Target As Fighter, ByVal DMG As Double, ByVal Ri As Random) As Double
        If Ri.Next(8) = 0 Then
            Target.TookCritical()
            Return DMG * 1.8
        Else
            Return DMG
        End If
    End Function
    ''' <summary>
    ''' Checked in order: Invincible zeroes damage; Rage halves it and sends half back at the
    ''' attacker; otherwise AutoDefense cuts it to 60%. Rage and AutoDefense never stack.
    ''' </summary>
    Private Function StatusAlterOfDamage(ByVal DMG As Double, ByVal Target As Fighter) As Double
        If (Target.Status And StatusEffects.Invincible) = StatusEffects.Invincible Then Return 0
        If (Target.Status And StatusEffects.Rage) = StatusEffects.Rage Then
            Me.HP -= CInt((DMG / 2))
            Return DMG * 0.5
        End If
        If (Target.Status And StatusEffects.AutoDefense) = StatusEffects.AutoDefense Then
            Return DMG * 0.6
        End If
        Return DMG
    End Function
    ''' <summary>
    ''' Like MakeHit, but each roll is from 1 to MyVigor*4 - 1, so strikes scale with vigor instead
    ''' of weapon offence.
    ''' </summary>
    Private Function MakeStrike(ByVal Count As Int32, ByVal Ri As Random) As Int32
        Dim Returned As Int32, I As Int32
        For I = 1 To Count
            Returned += Ri.Next(1, Me.MyVigor << 2)
        Next
        Return Returned
    End Function
    ''' <summary>
    ''' Non-physical counterpart of StatusAlterOfDamage: Reflection halves damage and sends half to
    ''' the caster, AutoBlock cuts it to 60%.
    ''' </summary>
    Private Function StatusNonPhysic(ByVal DMG As Double, ByVal Target As Fighter) As Double
        If (Target.Status And StatusEffects.Invincible) = StatusEffects.Invincible Then Return 0
        If (Target.Status And StatusEffects.Reflection) = StatusEffects.Reflection Then
            Me.HP -= CInt((DMG / 2))
            Return DMG / 2
        End If
        If (Target.Status And StatusEffects.AutoBlock) = StatusEffects.AutoBlock Then
            Return DMG * 0.6
        End If
        Return DMG
    End Function
    ''' <summary>
    ''' Called on the target by NextHitAttemptFails, so the event comes from the one who dodged.
    ''' </summary>
    Public Sub MissMe()
        RaiseEvent DodgedAttack(Me, New System.EventArgs)
    End Sub
    Public Sub TookCritical()
        RaiseEvent CriticalHit(Me, New System.EventArgs)
    End Sub
    ''' <summary>
    ''' Pipeline: grow burden, wake the target, roll dice scaled by Multiplier, reduce by defence,
    ''' try a critical, apply status modifiers, then subtract through HP so knockout and events
    ''' follow. Hit or miss is decided separately by NextHitAttemptFails.
    ''' </summary>
    Public Sub AttackFighter(ByVal Target As Fighter, ByVal Ri As Random, ByVal Numberofhits As Int32, ByVal Multiplier As Int32)
        Dim Immediate, DMG As Int32
        Dim RenewedDV As Derivector, Damage As Double
        ' Each hit adds a vector built from this attacker's offence and the target's defence to
        ' the target's Burden, which NewTurnUpdate turns into per-turn damage.
        RenewedDV = Derivector.BurdenDV(Me.Offense, Target.Defensev)
        Target.Burden.Add(RenewedDV)
        Target.Status = Target.Status And Not StatusEffects.Asleep
        Immediate = MakeHit(Numberofhits, Ri) * Multiplier
        Damage = ToDamage(Immediate, Target)
        'checking for critical hit
        Damage = TryCriticalHit(Target, Damage, Ri)
        Damage = StatusAlterOfDamage(Damage, Target)
        DMG = CInt(Damage)
        Target.HP -= DMG
    End Sub
    ''' <summary>
    ''' Same pipeline plus a chance at one ailment; here the burden uses the target's base Defense,
    ''' without armor.
    ''' </summary>
    Public Sub AttackFighter(ByVal Target As Fighter, ByVal Ri As Random, ByVal Numberofhits As Int32, ByVal Multiplier As Int32, _
                            ByVal StatusAilment As StatusEffects, ByVal PercentChance As Single)
        Dim Immediate, DMG As Int32
        Dim RenewedDV As Derivector, Damage As Double
        RenewedDV = Derivector.BurdenDV(Me.Offense, Target.Defense)
        Target.Burden.Add(RenewedDV)
        Target.Status = Target.Status And Not StatusEffects.Asleep
        Immediate = MakeHit(Numberofhits, Ri) * Multiplier
        ' PercentChance is a fraction against NextDouble in [0,1): 0.25 lands about a quarter of
        ' the time, 1 or more always. PoisonMe and PutToSleep still roll the target's StatDef;
        ' Slowed has no such roll.
        If PercentChance > Ri.NextDouble() Then
            'place status effect
            If StatusAilment = StatusEffects.Poisoned Then
                Target.PoisonMe(True)
            ElseIf ((StatusAilment And StatusEffects.Asleep) = StatusEffects.Asleep) Then
                ' Placed after the wake-up above, so sleep from this hit holds.
                Target.PutToSleep(True)
            ElseIf (StatusAilment And StatusEffects.Slowed) = StatusEffects.Slowed Then
                Target.Status = (Target.Status Or StatusEffects.Slowed)
            End If
        End If
        Damage = ToDamage(Immediate, Target)
        'checking for critical hit
        Damage = TryCriticalHit(Target, Damage, Ri)
        Damage = StatusAlterOfDamage(Damage, Target)
        DMG = CInt(Damage)
        Target.HP -= DMG
    End Sub
    ''' <summary>
    ''' Vigor-based dice, stamina-based reduction, non-physical status modifiers, no critical roll.
    ''' </summary>
    Public Function AtkNonPhysical(ByVal Target As Fighter, ByVal Ri As Random, ByVal Numberofstrikes As Int32, ByVal Multiplier As Int32) As Boolean
        Dim Immediate, DMG As Int32
        Dim Damage As Double
        Immediate = MakeStrike(Numberofstrikes, Ri) * Multiplier
        Damage = StatusNonPhysic(ToDamageNonPhysic(Immediate, Target), Target)
        DMG = CInt(Damage)
        Target.HP -= DMG
        Return True
    End Function
    ''' <summary>
    ''' The neutral damage is multiplied by the target's sensitivity to the element; a negative
    ''' factor heals through HP -= negative.
    ''' </summary>
    Public Function AtkNonPhysical(ByVal Target As Fighter, ByVal Ri As Random, ByVal Numberofstrikes As Int32, ByVal Multiplier As Int32, ByVal ElemAtk As ElementAttack) As Boolean
        Dim Immediate, DMG As Int32
        Dim Damage As Double
        Immediate = MakeStrike(Numberofstrikes, Ri) * Multiplier
        Damage = StatusNonPhysic(ToDamageNonPhysic(Immediate, Target), Target)
        Dim ElemSensitivity As Single
        If ElemAtk = ElementAttack.Fire Then
            ' ElemDef minus 128 plus the strap byte; ResetStrap's 128 cancels out. The sum must
            ' stay in 0..255 or CByte throws OverflowException. ElemDef 102 gives factor 0, 255
            ' gives 6, 0 gives -4.
            ElemSensitivity = ByteToElemDefense(CByte(Target.ElemDef(0) - 128 + Target.StrapElemDef(0)))
        ElseIf ElemAtk = ElementAttack.Ice Then
            ElemSensitivity = ByteToElemDefense(CByte(Target.ElemDef(1) - 128 + Target.StrapElemDef(1)))
        ElseIf ElemAtk = ElementAttack.Thunder Then
            ElemSensitivity = ByteToElemDefense(CByte(Target.ElemDef(2) - 128 + Target.StrapElemDef(2)))
        ElseIf ElemAtk = ElementAttack.Wind Then
            ElemSensitivity = ByteToElemDefense(CByte(Target.ElemDef(3) - 128 + Target.StrapElemDef(3)))
        ElseIf ElemAtk = ElementAttack.Water Then
            ElemSensitivity = ByteToElemDefense(CByte(Target.ElemDef(4) - 128 + Target.StrapElemDef(4)))
        ElseIf ElemAtk = ElementAttack.Earth Then
            ElemSensitivity = ByteToElemDefense(CByte(Target.ElemDef(5) - 128 + Target.StrapElemDef(5)))
        ElseIf ElemAtk = ElementAttack.Curative Then
            ' Curative heals by factor -1 but does triple damage to Undead.
            If (Target.Status And StatusEffects.Undead) = StatusEffects.Undead Then
                ElemSensitivity = 3
            Else : ElemSensitivity = -1 : End If
        Else : ElemSensitivity = 1
        End If
        Damage *= ElemSensitivity
        DMG = CInt(Damage)
        Target.HP -= DMG
        Return True
    End Function
    ''' <summary>
    ''' Vigor-based strike without a Multiplier, using the physical status rules (Rage,
    ''' AutoDefense). The attacker heals by the full computed amount even when the target had less
    ''' HP left.
    ''' </summary>
    Public Function DrainHP(ByVal Target As Fighter, ByVal Ri As Random, ByVal Numberofstrikes As Int32) As Boolean
        Dim Immediate, DMG As Int32
        Dim Damage As Double
        Immediate = MakeStrike(Numberofstrikes, Ri)
        Damage = StatusAlterOfDamage(ToDamageNonPhysic(Immediate, Target), Target)
        DMG = CInt(Damage)
        Target.HP -= DMG
        Me.HP += DMG
        Return True
    End Function
    ''' <summary>
    ''' PutToSleep, StopMe and Freeze reset their counters; SetAntidote starts Antidotetime at 1.
    ''' DamageReceived builds until the next level-up.
    ''' </summary>
    Private Sleepiness As Int32, Stoptime As Int32, Thawtime As Int32, Antidotetime As Int32, DamageReceived As Int32
    ''' <summary>
    ''' Gathers all per-turn damage into Hurt and applies it in one HP set, so Recovering offsets
    ''' poison first: MaxHP 200 with poison and Recovering gives 10 - 10 = 0, and no HP event fires.
    ''' </summary>
    Public Sub NewTurnUpdate()
        Dim Hurt As Int32 = 0
        If Burden.X >= 0 Then
            Hurt += Burden.X
            Burden.Elapse(1, True, False)
        End If
        If (Status And StatusEffects.Asleep) = StatusEffects.Asleep Then
            Sleepiness += 1
            ' Sleep lasts three updates; Xor clears the flag because it is known to be set here.
            If Sleepiness >= 3 Then Status = Status Xor StatusEffects.Asleep
        End If
        If (Status And StatusEffects.Stopped) = StatusEffects.Stopped Then
            Stoptime += 1
            If Stoptime >= 3 Then Status = Status Xor StatusEffects.Stopped
        End If
        If (Status And StatusEffects.Frozen) = StatusEffects.Frozen Then
            Thawtime += 1
            ' Freeze lasts five updates; stop, above, lasts three.
            If Thawtime >= 5 Then Status = Status Xor StatusEffects.Frozen
        End If
        If (Status And StatusEffects.Poisoned) = StatusEffects.Poisoned Then
            Hurt += Me.MaxHP \ 20
            ' Counts only after SetAntidote: from 1 it reaches 4 on the third update, so poison
            ' hurts three more times, including the update that clears it.
            If Antidotetime > 0 Then
                Antidotetime += 1
                If Antidotetime >= 4 Then
                    Status = Status And Not StatusEffects.Poisoned
                    Antidotetime = 0
                End If
            End If
        End If
        If (Status And StatusEffects.HeavyPoison) = StatusEffects.HeavyPoison Then
            Hurt += Me.MaxHP \ 6
        End If
        If (Status And StatusEffects.Recovering) = StatusEffects.Recovering Then
            Hurt -= Me.MaxHP \ 20
        End If
        ' A negative Hurt heals through the setter, which caps at MaxHP and cannot revive.
        Me.HP -= Hurt
    End Sub

    ''' <summary>
    ''' Ignores format and provider; prints level, HP, offence and defence, then Burden on a second
    ''' line.
    ''' </summary>
    Public Shadows Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
        Dim SB As New System.Text.StringBuilder
        SB.AppendFormat("Level {0}; HP = {1}/{2} | Attack = {3}; Defense = {4}", Me.Level, Me.mHP, MaxHP, Me.Offense, Me.Defensev)
        SB.Append(System.Environment.NewLine)
        SB.Append(Burden.ToString("", Nothing))
        Return SB.ToString
    End Function

    ''' <summary>
    ''' Levels up at most once per call, carrying leftover points: NextLevel 30 plus 50 gained
    ''' leaves -20, so Control is 20 and the new NextLevel is the advanced X minus 20. Returns what
    ''' is still needed.
    ''' </summary>
    Public Function AddExperience(ByVal AddedExp As Int32) As Int32
        Experience += AddedExp
        NextLevel -= AddedExp
        If NextLevel <= 0 Then
            Dim Control As Int32 = -NextLevel
            Level += 1
            ' Called before X is read below, so the new requirement comes from the advanced value.
            ExperienceStatus.Elapse(1, False, False)
            Attack.Add(DelAttack)
            Defense.Add(DelDefense)
            SkillVigor += DelVigor
            SkillStamina += DelStamina
            Evade += DelEvade
            HitRatio += DelHitRatio
            NextLevel = ExperienceStatus.X - Control
            ' Damage taken since the last level-up adds an eighth to MaxHP: 400 received gives
            ' +50. Current HP is not raised.
            MaxHP += DamageReceived \ 8
            DamageReceived = 0
            RaiseEvent LevelUp(Me, New System.EventArgs)
        End If
        Return NextLevel
    End Function
    Public Function Clone() As Fighter
        ' Shallow copy: array fields such as ElemDef, StatDef, SkillList and the strap bytes are
        ' shared, so changing an element in one changes it in both; the clone also keeps the
        ' original's event handlers.
        Clone = DirectCast(Me.MemberwiseClone, Fighter)
    End Function
    Public Sub Restore()
        ' Writes the fields directly, so no HP events fire and the knockout and low-HP flags stay
        ' as they were.
        mHP = MaxHP
        Burden = New Derivector(0, 0, 0) 'since the fighter ISNT doing anything, get rid of all speed malus
    End Sub
    Public Sub BattleVictoryRestore()
        Burden = New Derivector(0, 0, 0) 'since the fighter ISNT doing anything, get rid of all speed malus
        ' Drops every status not listed, such as Asleep, Stopped, Slowed and Rage; HP is
        ' untouched.
        Status = Status And (StatusEffects.Poisoned Or StatusEffects.Frozen Or StatusEffects.Paralyzed Or StatusEffects.Dizziness Or StatusEffects.Weakpoint Or StatusEffects.Headache Or _
                  StatusEffects.HeavyPoison Or StatusEffects.Counterattack Or StatusEffects.CounterattackOnly)
        'As a general rule only status effects that recover passively are retained.
    End Sub
    Public Sub ResetStrap()
        'USED FOR SAFETY
        StrapElemDef = New Byte() {128, 128, 128, 128, 128, 128}
        StrapEvade = 0 : StrapHitRatio = 0 : StrapSpeed = 0 : StrapStamina = 0 : StrapStatDef = New Byte(31) {} : StrapVigor = 0
    End Sub
    Public Shared Function ByteToElemDefense(ByVal B As Byte) As Single
        Dim Temp As Single = CType(B, Single)
        ' Linear map of 0..255 onto -4..6: 0 gives -4, 102 gives 0, 128 about 1.02, 255 gives 6.
        Temp = Temp * 10 / 255 - 4 : Return Temp
    End Function
    Public Shared Function ElemDefenseToByte(ByVal S As Single) As Byte
        ' CByte rounds half to even: 1 gives 127.5, stored as 128. Inputs outside about -4..6
        ' overflow and throw.
        Dim Temp As Byte = CByte(255 * (S + 4) / 10.0F)
        Return Temp
    End Function
    ' One generator for every status roll, so rolls made in the same clock tick still differ.
    Private Shared StatusRoll As New Random
    Public Sub PutToSleep(ByVal CheckStatusDefense As Boolean)
        ' The ailment lands when StatDef(1) is below a 0..255 roll: StatDef 0 succeeds 255 times
        ' in 256, 128 about half, 255 never. False skips the roll; Sleepiness restarts for the
        ' full three turns.
        If Not CheckStatusDefense OrElse StatDef(1) < StatusRoll.Next(256) Then
            Status = Status Or StatusEffects.Asleep
            Sleepiness = 0
        End If
    End Sub
    Public Sub StopMe(ByVal CheckStatusDefense As Boolean)
        ' Same roll against StatDef(3); Stoptime restarts.
        If Not CheckStatusDefense OrElse StatDef(3) < StatusRoll.Next(256) Then
            Status = Status Or StatusEffects.Stopped
            Stoptime = 0
        End If
    End Sub
    Public Sub Freeze(ByVal CheckStatusDefense As Boolean)
        ' Same roll against StatDef(4); Thawtime restarts.
        If Not CheckStatusDefense OrElse StatDef(4) < StatusRoll.Next(256) Then
            Status = Status Or StatusEffects.Frozen
            Thawtime = 0
        End If
    End Sub
    Public Sub PoisonMe(ByVal CheckStatusDefense As Boolean)
        ' Roll against StatDef(0); poison has no turn counter, and NewTurnUpdate clears it only
        ' after SetAntidote.
        If Not CheckStatusDefense OrElse StatDef(0) < StatusRoll.Next(256) Then Status = Status Or StatusEffects.Poisoned
    End Sub
    Public Sub SetAntidote()
        ' If the fighter is not yet poisoned, the value waits here and the countdown begins once
        ' poison is set.
        Antidotetime = 1
    End Sub
    Public Sub WakeUp()
        ' Guarded by StatusFX, so Xor only ever clears the flag.
        If Me.StatusFX(StatusEffects.Asleep) Then Status = Status Xor StatusEffects.Asleep
    End Sub
    Public Sub Deburden()
        'NOTE THAT, unlike NewTurnUpdate and WakeUp, this...is...A CHEAT.
        Burden = New Derivector(0, 0, 0)
    End Sub
    ''' <summary>
    ''' Default property, so fighter(StatusEffects.X) tests a status; a combined mask is True only
    ''' when all its flags are set.
    ''' </summary>
    Default Public ReadOnly Property StatusFX(ByVal S As StatusEffects) As Boolean
        Get
            Return (Status And S) = S
        End Get
    End Property
#Region "Equipment"

    ''' <summary>
    ''' WeaponAtk and ArmorDef add into Offense and Defensev; WeaponAtk.A above 0 also triples
    ''' Accuracy. Equipment and strap fields are saved only in the full layout.
    ''' </summary>
    Public WeaponAtk As Derivector, Weapon As InvItemTypes
    Public ArmorDef As Derivector, Armor As InvItemTypes
    Public StrapVigor As Int32, StrapStamina As Int32, StrapHitRatio As Int32, StrapEvade As Int32, StrapSpeed As Int32
    Public StrapElemDef() As Byte = New Byte(5) {}, StrapStatDef() As Byte = New Byte(31) {}, Strap As InvItemTypes

#End Region

    ''' <summary>
    ''' In neither saved layout; each constructor sets it to -1.
    ''' </summary>
    Public CounteringTarget As Int32
End Class

End Namespace
