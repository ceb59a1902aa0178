' Stand-in for the game's scripting host API: the enums the mod names.
' Values of Hash and WeaponHash members are stand-in identifiers derived from the names
' (Hash: FNV-1a 64 of the name, or the number a _0x name carries; WeaponHash: the
' one-at-a-time hash of "weapon_" + the lower-cased name). Native.vb lists the few natives the stand-in answers.

Namespace GTA.Native

    Public Enum Hash As ULong
        ADD_OWNED_EXPLOSION = &H3C4514EEAFA092C6UL
        ADD_RELATIONSHIP_GROUP = &H5EEE0F09CEDAE8D3UL
        ATTACH_CAM_TO_ENTITY = &H1805FBE37B7CBA26UL
        CLEAR_ALL_PED_PROPS = &H710F71B2322D9855UL
        CLEAR_PED_LAST_DAMAGE_BONE = &H82F9704AE208A57AUL
        CREATE_OBJECT = &HF74DCCDD8D545B05UL
        CREATE_PED_INSIDE_VEHICLE = &H0B8EB66ACE3FA157UL
        DELETE_ALL_TRAINS = &H388751FC7703A93CUL
        DISABLE_CONTROL_ACTION = &HEF319D74238C2870UL
        DOES_BLIP_EXIST = &H604B6E16F410F156UL
        DRAW_MARKER = &HA259F34C5E86F66EUL
        ENABLE_CONTROL_ACTION = &H87D92D6B6640D513UL
        GET_CLOSEST_OBJECT_OF_TYPE = &H80BF0EB39BAF9B26UL
        GET_CONTROL_VALUE = &HEC0EF128B76E0C97UL
        GET_ENTITY_ANIM_CURRENT_TIME = &H161BF4DA8599C005UL
        GET_FOLLOW_PED_CAM_VIEW_MODE = &H429A26AA983EF7C5UL
        GET_FRAME_COUNT = &H03CBD2E672B63E8DUL
        GET_HASH_KEY = &H15FC343BFA7D41DCUL
        GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS = &H747A165677343C72UL
        GET_PED_BONE_COORDS = &HFEECB82BF462263BUL
        GET_PED_CONFIG_FLAG = &HBA7D55F2CEC12663UL
        GET_PED_DRAWABLE_VARIATION = &HB7BC08BF314EB102UL
        GET_PED_LAST_DAMAGE_BONE = &HB243D27A21BDCE65UL
        GET_PED_PROP_INDEX = &HD1D716AE75F9B1A8UL
        GET_PED_PROP_TEXTURE_INDEX = &HC59C26E4037F7204UL
        GET_PED_TEXTURE_VARIATION = &HCCA7F2898BECD307UL
        GET_PED_TYPE = &H77F4965C0B7D0D62UL
        GET_TRAIN_CARRIAGE = &HE6A1921641C67FBDUL
        GIVE_WEAPON_TO_PED = &HBD1474E1A067875DUL
        HAS_ANIM_DICT_LOADED = &H87B14A26FFA18C5AUL
        HAS_CLIP_SET_LOADED = &HC39CE9211F3EC2D7UL
        IS_CONTROL_JUST_PRESSED = &H5E44D250B5A54487UL
        IS_CONTROL_JUST_RELEASED = &H99891A260BC621C0UL
        IS_CONTROL_PRESSED = &H545BC1EA8083799AUL
        IS_DISABLED_CONTROL_JUST_PRESSED = &H64919B2949DB0DEAUL
        IS_DISABLED_CONTROL_JUST_RELEASED = &H695E33E74EC8CA97UL
        IS_DISABLED_CONTROL_PRESSED = &HBD10E28F3D5D1609UL
        IS_ENTITY_PLAYING_ANIM = &HD9963AB786485AB8UL
        IS_EXPLOSION_IN_SPHERE = &H267B7C025F1506ABUL
        IS_MODEL_IN_CDIMAGE = &HEC25135279ABA208UL
        IS_MODEL_VALID = &H5C8A0841CEC7439EUL
        IS_PED_COMPONENT_VARIATION_VALID = &HAD3FCF40829593D4UL
        IS_PED_HUMAN = &H56C59A1331F34F35UL
        IS_PED_RAGDOLL = &H1190E5FA0D7BA457UL
        IS_THIS_MODEL_A_TRAIN = &H171725818C489295UL
        REMOVE_ANIM_DICT = &H5425A252340EB480UL
        REMOVE_PARTICLE_FX_FROM_ENTITY = &H2DAB0869E694769EUL
        REQUEST_ADDITIONAL_COLLISION_AT_COORD = &H89A7405C4D53CEF5UL
        REQUEST_ANIM_DICT = &H807458A9356A19C3UL
        REQUEST_CLIP_SET = &H65814D6237F043CAUL
        REQUEST_COLLISION_AT_COORD = &H8409AD96BD86D809UL
        REQUEST_MODEL = &H07233640465CACF4UL
        REVIVE_INJURED_PED = &HA0908E296A6A0F0CUL
        SET_BLOCKING_OF_NON_TEMPORARY_EVENTS = &HAC31C19E570070F7UL
        SET_ENTITY_ALPHA = &H26EFD94C459DE284UL
        SET_ENTITY_ANIM_CURRENT_TIME = &H168792C5D82E3ED1UL
        SET_ENTITY_AS_MISSION_ENTITY = &HC2E983F54D9B6199UL
        SET_ENTITY_MAX_SPEED = &H513FFE934863066EUL
        SET_ENTITY_MOTION_BLUR = &HC88401F308313BE2UL
        SET_ENTITY_PROOFS = &HC8824F9956C23B27UL
        SET_GAMEPLAY_CAM_RELATIVE_PITCH = &H17DE4E7C5CC9D968UL
        SET_HELI_BLADES_FULL_SPEED = &HB62BF9D22E395EE2UL
        SET_PED_CAN_EVASIVE_DIVE = &HFF15525F0B3ABC4FUL
        SET_PED_CAN_PLAY_AMBIENT_ANIMS = &HF3199D8729129AA1UL
        SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS = &H47DC7A6D1B6EBB01UL
        SET_PED_CAN_PLAY_GESTURE_ANIMS = &H489C305526641816UL
        SET_PED_CAN_PLAY_VISEME_ANIMS = &HAD7BBCDF42475CC6UL
        SET_PED_COMPONENT_VARIATION = &H051F9101860EEDD7UL
        SET_PED_CONFIG_FLAG = &H8C3745F117B6CFAFUL
        SET_PED_DEFAULT_COMPONENT_VARIATION = &H91DF53FFD6A9B269UL
        SET_PED_INTO_VEHICLE = &H705CE45BFD84DFAFUL
        SET_PED_PROP_INDEX = &H89020A1A95762CA4UL
        SET_PED_RANDOM_COMPONENT_VARIATION = &H02271688FC15FC73UL
        SET_PED_RELATIONSHIP_GROUP_HASH = &HA0A03F3E1ED860C1UL
        SET_PED_TO_RAGDOLL = &HBED0E5B4C4AE55D7UL
        SET_PLAYER_MODEL = &HFF30DF789BC325DFUL
        SET_RANDOM_TRAINS = &H1BD2A1B2D421D85FUL
        SHOOT_SINGLE_BULLET_BETWEEN_COORDS = &HDD54A8FB76CF2840UL
        STOP_ANIM_TASK = &H0C0F53369FB6D09DUL
        TASK_HELI_MISSION = &HC61F5FD9D4ECA4F4UL
        TASK_LEAVE_VEHICLE = &HECDC3A0B3D5A31DBUL
        TASK_PLAY_ANIM = &HD38A8C7378D43025UL
        _0x032D49C5E359C847 = &H032D49C5E359C847UL
        _0xEE08C992D238C5D1 = &HEE08C992D238C5D1UL
    End Enum

    Public Enum WeaponHash As UInteger
        APPistol = &H22D8FE39UI
        AdvancedRifle = &HAF113F99UI
        AssaultRifle = &HBFEFFF6DUI
        AssaultSMG = &HEFE7E2DFUI
        AssaultShotgun = &HE284C527UI
        BZGas = &HA0973D5EUI
        Bat = &H958A4A8FUI
        BullpupRifle = &H7F229F94UI
        BullpupShotgun = &H9D61E50FUI
        CarbineRifle = &H83BF0278UI
        CombatMG = &H7FD62962UI
        CombatPDW = &H0A3D4D34UI
        CombatPistol = &H5EF9FEC4UI
        Crowbar = &H84BD7BFDUI
        Dagger = &H92A27487UI
        FireExtinguisher = &H060EC506UI
        Firework = &H7F7497E5UI
        GolfClub = &H440E4788UI
        Grenade = &H93E220BDUI
        GrenadeLauncher = &HA284510BUI
        GrenadeLauncherSmoke = &HEF8E9CCFUI
        Gusenberg = &H61012683UI
        Hammer = &H4E875F73UI
        Hatchet = &HF9DCBF2DUI
        HeavyPistol = &HD205520EUI
        HeavyShotgun = &H3AABBBAAUI
        HeavySniper = &H0C472FE2UI
        HomingLauncher = &H63AB0442UI
        Knife = &H99B507EAUI
        MG = &H9D07F764UI
        MarksmanRifle = &HC734385AUI
        MicroSMG = &H13532244UI
        Minigun = &H42BF8A85UI
        Molotov = &H24B17070UI
        Musket = &HA89CB99EUI
        Nightstick = &H678B81B1UI
        PetrolCan = &H34A67B97UI
        Pistol = &H1B06D571UI
        Pistol50 = &H99AEEB3BUI
        ProximityMine = &H3AC66E5FUI
        PumpShotgun = &H1D073A89UI
        RPG = &HB1CA77B1UI
        Railgun = &H6D544C99UI
        SMG = &H2BE6766BUI
        SNSPistol = &HBFD21232UI
        SawnOffShotgun = &H7846A318UI
        SmokeGrenade = &HFDBC8A50UI
        SniperRifle = &H05FC3C11UI
        Snowball = &H0787F0BBUI
        SpecialCarbine = &HC0A3098DUI
        StickyBomb = &H2C3731D9UI
        StunGun = &H3656C8C1UI
        Unarmed = &HA2719263UI
        VintagePistol = &H083839C4UI
    End Enum

    Public Enum PedHash As UInteger
        Unknown = 0UI
    End Enum

End Namespace

Namespace GTA

    Public Enum Bone
        SKEL_ROOT = 0
        IK_Head = 1
        IK_L_Foot = 2
        IK_L_Hand = 3
        IK_R_Foot = 4
        IK_R_Hand = 5
        IK_Root = 6
        MH_L_Knee = 7
        MH_R_Knee = 8
        PH_R_Hand = 9
        SKEL_Head = 10
        SKEL_L_Calf = 11
        SKEL_L_Foot = 12
        SKEL_L_Forearm = 13
        SKEL_L_Thigh = 14
        SKEL_L_UpperArm = 15
        SKEL_Neck_1 = 16
        SKEL_R_Calf = 17
        SKEL_R_Foot = 18
        SKEL_R_Forearm = 19
        SKEL_R_Hand = 20
        SKEL_R_Thigh = 21
        SKEL_R_UpperArm = 22
        SKEL_Spine0 = 23
        SKEL_Spine1 = 24
        SKEL_Spine2 = 25
        SKEL_Spine3 = 26
    End Enum

    Public Enum IntersectOptions
        Everything = -1
        None = 0
        Map = 1
    End Enum

    Public Enum VehicleSeat
        None = -3
        Any = -2
        Driver = -1
        Passenger = 0
        LeftRear = 1
        RightRear = 2
        ExtraSeat1 = 3
        ExtraSeat2 = 4
        ExtraSeat3 = 5
        ExtraSeat4 = 6
        ExtraSeat5 = 7
    End Enum

    Public Enum BlipColor
        White = 0
        Red = 1
        Green = 2
        Blue = 3
        Yellow = 5
    End Enum

    Public Enum BlipSprite
        Standard = 1
        PoliceHelicopterAnimated = 422
    End Enum

    Public Enum VehicleWindow
        FrontLeftWindow = 0
        FrontRightWindow = 1
        BackLeftWindow = 2
        BackRightWindow = 3
    End Enum

    Public Enum VehicleDoor
        FrontLeftDoor = 0
        FrontRightDoor = 1
        BackLeftDoor = 2
        BackRightDoor = 3
        Hood = 4
        Trunk = 5
    End Enum

    Public Enum MarkerType
        UpsideDownCone = 0
    End Enum

    Public Enum CameraShake
        None = 0
        LargeExplosion = 2
    End Enum

    Public Enum ExplosionType
        Grenade = 0
        Rocket = 4
    End Enum

    Public Enum WeaponGroup As UInteger
        Unknown = 0UI
    End Enum

    Public Enum RopeType
        Normal = 0
    End Enum

    Public Enum VehicleColor
        Black = 0
    End Enum

    Public Enum PedComponent
        Face = 0
    End Enum

End Namespace

Namespace GTA.NaturalMotion

    ''' <summary>Placeholder: the mod imports this namespace and uses nothing from it.</summary>
    Public Enum MessageKind
        None = 0
    End Enum

End Namespace
