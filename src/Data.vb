' Declares the shared enums and event delegates for the Island namespace. InvItemTypes numbers
' inventory items in category blocks marked by comments. Skills lists the actions a battler can
' use. StatusEffects is a bit-flag set, so one value can hold several conditions at once.
Namespace Island
Public Enum InvItemTypes
    ''' <summary>
    ''' NoItem is the first member with no explicit value, so it is 0 and is what an unassigned
    ''' InvItemTypes variable holds.
    ''' </summary>
    NoItem
    ''Rations
    H_Ration
    B_Ration
    M_Ration
    P_Ration
    ''Medicines
    v
    vi
    vii
    viii
    ix
    Poison_Antidote
    Wake_Ball ''Sleep_Antidote
    xii
    ''Salgadors
    xiii
    xiv
    xv
    xvi
    ''Hammers
    xvii
    xviii
    xix
    xx
    ''Scarves
    xxi
    xxii
    ''Suits
    xxiii
    xxiv
    xxv
    xxvi
    xxvii
    xxviii
    xxix
    xxx
    xxxi
    ''Salgador Tuners
    Iron_Salgador
    Quartz_Salgador
    Steel_Salgador
    Topaz_Salgador
    ''Tools
    xxxvi
    xxxvii
    xxxviii
    xxxix
    xl
    Utility_Hammer
    Sledge_Hammer
    xliii
    xliv
    ''Ammo
    Tacet_15
    Silencer_15
    xlvii
        xlviii
    ''Weapons
    il
    l
    li
    lii
    liii
    liv
    lv
    lvi
    lvii
    lviii
    lix
    lx
    lxi
    lxii
    lxiii
        ''Armour
        IPR_Suit
        Jinken_Suit
        lxvi
        lxvii
        lxviii
        lxix
        ''Equipment
    lxx
    lxxi
    lxxii
    lxxiii
    lxxiv
    lxxv
    lxxvi
    lxxvii
    lxxviii
    lxxix
    lxxx
    lxxxi
    lxxxii
    lxxxiii
    lxxxiv
    ''Key Items
    Gaselier_Dam_Key
    lxxxvi
    lxxxvii
    lxxxviii
    lxxxix
    xc
    xci
    xcii
    xciii
    xciv
    vc
    ''Poisons
    Accuracy_Strap
    Water_Absorber
    Anti_Poison
    ''Alchemy
    ic
    c
    ci
    cii
    ciii
    civ
    cv
    cvi
    cvii
    cviii
    cix
    cx
    cxi
    cxii
    cxiii
    cxiv
    cxv
    cxvi
    cxvii
    cxviii
    cxix
    cxx
    cxxi
    cxxii
    cxxiii
    cxxiv
    cxxv
    cxxvi
    cxxvii
    ''Stones
    Bazooka_Shell
    Water_Stone
    Earth_Stone
    Wind_Stone
    Fire_Stone
    Ice_Stone
    Volt_Stone
    ''Metal
    Metal_Box
    Venom
End Enum

Public Delegate Sub KOdArrayEventHandler(ByVal sender As Object, ByVal e As IndexedEventArgs)
Public Delegate Sub KOdEventHandler(ByVal sender As Object, ByVal e As EventArgs)

Public Enum Skills
    ''' <summary>
    ''' Nothing is bracketed because it is a keyword; as the first member it is 0, the default
    ''' Skills value.
    ''' </summary>
    [Nothing]
    ''Attacks
    Hit
    Scissors
    Bite
    Transmit
    Bazooka
    Drain
    ''Alchemy
    Water
    Earth
    Wind
    Fire
    Ice
    Volt
    ''Sleep
    Sleep
    ''Slowing
    Impedance
    ''Space Battler
    AbsolutelyNothing
    AirBlast
End Enum

''' <summary>
''' Each value is a single bit, so effects combine with Or and are tested with And. For example,
''' Poisoned Or Slowed gives 1 + 4 = 5. There is no zero member, so "no effects" has no name.
''' </summary>
<Flags()> Public Enum StatusEffects
    Poisoned = 1
    Asleep = 2
    Slowed = 4
    Stopped = 8
    Frozen = 16
    Paralyzed = 32
    Irregular = 64
    Dizziness = 128
    Confused = 256
    Weakpoint = 512
    Headache = 1024
    HeavyPoison = 2048
    Undead = 4096
    AutoDefense = 8192
    AutoBlock = 16384
    Quick = 32768
    Reflection = 65536
    Rage = 131072
    Recovering = 262144
    Extra1 = 524288
    Boss = 1048576
    Counterattack = 2097152
    CounterattackOnly = 4194304
    ''' <summary>
    ''' Invincible is bit 23. The underlying type is Integer, so bits 24 through 30 are still free
    ''' for new flags.
    ''' </summary>
    Invincible = 8388608
End Enum
End Namespace
