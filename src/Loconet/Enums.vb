Namespace Loconet

    ''' <summary>LocoNet opcodes (byte 0 of each packet).</summary>
    Public Enum OpCodes As Byte
        OPC_BUSY = &H81
        OPC_GPOFF = &H82
        OPC_GPON = &H83
        OPC_IDLE = &H85
        OPC_LOCO_SPD = &HA0
        OPC_LOCO_DIRF = &HA1
        OPC_LOCO_SND = &HA2
        OPC_LOCO_F912 = &HA3
        OPC_SW_REQ = &HB0
        OPC_SW_REP = &HB1
        OPC_INPUT_REP = &HB2
        OPC_LONG_ACK = &HB4
        OPC_SLOT_STAT1 = &HB5
        OPC_UNLINK_SLOTS = &HB8
        OPC_LINK_SLOTS = &HB9
        OPC_MOVE_SLOTS = &HBA
        OPC_RQ_SL_DATA = &HBB
        OPC_SW_STATE = &HBC
        OPC_LOCO_ADR_P2 = &HBE
        OPC_LOCO_ADR = &HBF
        OPC_MULTI_SENSE = &HD0
        OPC_EXP_SLOT_CMD = &HD4
        OPC_EXP_LOCO_CMD = &HD5
        OPC_LISSY_UPDATE = &HE4
        OPC_PEER_XFER = &HE5
        OPC_SL_RD_DATA_P2 = &HE6
        OPC_SL_RD_DATA = &HE7
        OPC_IMM_PACKET = &HED
        OPC_WR_SL_DATA_P2 = &HEE
        OPC_WR_SL_DATA = &HEF
    End Enum

    Public Enum OnOff As Byte
        Off = 0
        [On] = 1
    End Enum

    Public Enum YesNo As Byte
        No = 0
        Yes = 1
    End Enum

    ''' <summary>Bit 5 of a DIRF byte.</summary>
    Public Enum LocoDirection As Byte
        Forward = 0
        Reverse = 1
    End Enum

    ''' <summary>Bit 5 of a switch request's second byte: 1 is closed (straight).</summary>
    Public Enum SwitchState As Byte
        Thrown = 0
        Straight = 1
    End Enum

    ''' <summary>STAT1 bits 4-5.</summary>
    Public Enum SlotActivity As Byte
        Free = 0
        Common = 1
        Idle = 2
        InUse = 3
    End Enum

    ''' <summary>STAT1 bits 3 (bit 1 here) and 6 (bit 0 here), as BitWise.GetConsistType reads them.</summary>
    Public Enum ConsistType As Byte
        NoConsist = 0
        ConsistTop = 1
        ConsistSub = 2
        ConsistMid = 3
    End Enum

    ''' <summary>STAT1 bits 0-2: decoder type and speed steps.</summary>
    Public Enum SpeedSteps As Byte
        Dcc28 = 0
        Dcc28Trinary = 1
        Dcc14 = 2
        Dcc128 = 3
        Dcc28AdvConsist = 4
        Dcc128AdvConsist = 7
    End Enum

    ''' <summary>Bit 5 of a DS54 report: the aux or the switch input of an input pair.</summary>
    Public Enum DS54InputType As Byte
        Aux = 0
        [Switch] = 1
    End Enum

    ''' <summary>Bit 6 of a switch report's second byte: output or input levels.</summary>
    Public Enum SwitchInputType As Byte
        Output = 0
        Input = 1
    End Enum

    ''' <summary>Bits 5-6 of a multi-sense report's first data byte.</summary>
    Public Enum MultiSenseType As Byte
        Transponder = 0
        TransponderDetect = 1
        DeviceProgram = 2
        PowerManager = 3
    End Enum

    ''' <summary>The opcode (bit 7 cleared) that a long acknowledge answers.</summary>
    Public Enum LongAckType As Byte
        UnlinkSlots = &H38
        LinkSlots = &H39
        MoveSlots = &H3A
        SwitchState = &H3C
        LocoAdr = &H3F
        ImmPacket = &H6D
        WriteSlotData = &H6F
        ProgTask = &H7F
    End Enum

    ''' <summary>Programmer task PCMD bits 2-5 (write bit 6 apart).</summary>
    Public Enum DccProgMode As Byte
        OpsBitNoFeedback = &H4
        DirectBit = &H8
        OpsBitFeedback = &HC
        PhysRegister = &H10
        PagedByte = &H20
        OpsByteNoFeedback = &H24
        DirectByte = &H28
        OpsByteFeedback = &H2C
    End Enum

    Public Enum BaudRate As Integer
        _19200 = 19200
        _57600 = 57600
        _115200 = 115200
    End Enum

End Namespace
