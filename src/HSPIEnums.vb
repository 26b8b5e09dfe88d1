''' <summary>
''' Defines three integer enums of codes: actions a device can be asked to perform, KNX data point
''' types, and a three-way KNX action role. enumActions uses negative codes grouped by thousands, so
''' each block shares a prefix (for example -11xxx for universal control actions and -99xxx for bus
''' actions). enumDataPointTypes encodes most members as main group × 1000 + subtype; integer
''' division by 1000 recovers the group. Custom data point types sit in the 9999xx range, well above
''' every standard value listed. Members with duplicate values are aliases and compare equal.
''' </summary>
Public Enum enumActions
    ''' <summary>
    ''' Unknown is -9999, a four-digit value that falls outside every five-digit action block and is
    ''' distinct from the zero-valued unset members.
    ''' </summary>
    Unknown = -9999

    ' The unset action, which SetupHSDevice replaces by the type's default.
    Undefined = 0
    ''' <summary>
    ''' None and [Set] share the value 0 with Undefined, so a Select Case on any one of them also
    ''' matches the other two. For value 0, ToString returns only one of the three names.
    ''' </summary>
    None = 0
    [Set] = 0

    ' Bus Actions
    Connect = -99001
    ''' <summary>
    ''' Bus actions share the -99xxx prefix, and the last digits count up from 001 within the block;
    ''' the device blocks below follow the same layout.
    ''' </summary>
    Disconnect = -99002
    Poll = -99003

    ' Device - Universal - Control Actions
    Binary_On = -11001
    ''' <summary>
    ''' Universal control actions occupy -11001 to -11005; the control-switch block mirrors them at
    ''' -21xxx with an extra NoAction member.
    ''' </summary>
    Binary_Off = -11002
    Binary_Toggle = -11003
    Scene_On = -11004
    Scene_Off = -11005

    ' Device - Universal - Control Switch
    Control_On = -21001
    Control_Off = -21002
    Control_Toggle = -21003
    Control_NoAction = -21004

    ' Device - Dimming Actions
    Dimmer_Start_Brighten = -31001
    ''' <summary>
    ''' Dimming uses -31xxx and blinds use -32xxx, so the first two digits distinguish these two
    ''' motion-control families.
    ''' </summary>
    Dimmer_Start_Dimming = -31002
    Dimmer_Stop_Dim_Action = -31003

    ' Device - Universal - Blinds/Shutter Actions
    Blinds_Open = -32001
    Blinds_Close = -32002
    Blinds_Start_Opening = -32003
    Blinds_Start_Closing = -32004
    Blinds_Stop_OpenClose = -32005

    ' Device - Step Actions - Decrease Value
    Step_Decrease_0 = -33000
    ''' <summary>
    ''' The step number is the last digit of the value: Step_Decrease_n = -(33000 + n). For example,
    ''' Step_Decrease_5 = -33005, and -(-33005) - 33000 = 5. The 0 variant is -33000.
    ''' </summary>
    Step_Decrease_1 = -33001
    Step_Decrease_2 = -33002
    Step_Decrease_3 = -33003
    Step_Decrease_4 = -33004
    Step_Decrease_5 = -33005
    Step_Decrease_6 = -33006
    Step_Decrease_7 = -33007

    ' Device - Step Actions - Increase Value
    Step_Increase_0 = -34000
    ''' <summary>
    ''' Increase steps follow the same rule with base 34000: Step_Increase_3 = -34003, and -(-34003)
    ''' - 34000 = 3.
    ''' </summary>
    Step_Increase_1 = -34001
    Step_Increase_2 = -34002
    Step_Increase_3 = -34003
    Step_Increase_4 = -34004
    Step_Increase_5 = -34005
    Step_Increase_6 = -34006
    Step_Increase_7 = -34007

    ' Device - Thermostat Actions
    TStatSet_Increase = -41001
    ''' <summary>
    ''' Thermostat actions split into three sub-blocks: -41xxx adjusts the setpoint, -42xxx sets
    ''' heating on or off, and -43xxx selects a mode.
    ''' </summary>
    TStatSet_Decrease = -41002
    TStatHeating_Heat = -42001
    TStatHeating_Off = -42002
    TStatMode_Next = -43001
    TStatMode_Previous = -43002
    TStatMode_Auto = -43003
    TStatMode_Comfort = -43004
    TStatMode_Standby = -43005
    TStatMode_Economy = -43006
    TStatMode_Building_Protection = -43007

    ' Device - UI - Buttons - House Status
    BuildingMode_InUse = -44001
    ''' <summary>
    ''' Building-mode and occupancy-mode buttons use separate blocks (-44xxx and -45xxx), each with
    ''' three states numbered 001 to 003.
    ''' </summary>
    BuildingMode_NotUsed = -44002
    BuildingMode_Protection = -44003

    ' Device - UI - Buttons - Thermostat Status
    OccupancyMode_Occupied = -45001
    OccupancyMode_Standby = -45002
    OccupancyMode_NotOccupied = -45003
End Enum

Public Enum enumDataPointTypes
#Region "Custom DataPoint Types"

    ''' <summary>
    ''' Not_Set is 999999 rather than 0. No member of this enum has the value 0, so an uninitialized
    ''' variable of this type matches no named member.
    ''' </summary>
    Not_Set = 999999
    KNX_Root = 999998
    TStat_Root = 999997
    TStat_Temp = 999996
    TStat_SetPoint = 999995
    TStat_HeatingValve = 999994

#End Region

#Region "KNX - 1 Bit DataPoint Types"

    ''' <summary>
    ''' Switch is 1001: 1001 \ 1000 = 1 gives main group 1, and 1001 Mod 1000 = 1 gives subtype 1.
    ''' </summary>
    Switch = 1001
    [Boolean] = 1002
    Enable = 1003
    Ramp = 1004
    Alarm = 1005
    Binary = 1006
    [Step] = 1007
    UpDown = 1008
    OpenClose = 1009
    Start = 1010
    State = 1011
    Invert = 1012
    DimSendStyle = 1013
    InputSource = 1014
    Reset = 1015
    Ack = 1016
    Trigger = 1017
    Occupancy = 1018
    WindowDoor = 1019
    ''' <summary>
    ''' Value 1020 has no member. Converting that integer yields an unnamed enum value whose
    ''' ToString is just the number.
    ''' </summary>
    LogicalFunction = 1021
    SceneAB = 1022
    ShutterBlinds = 1023
    ''' <summary>
    ''' HeatCool 1100 is still in group 1 (1100 \ 1000 = 1), even though its subtype breaks the
    ''' consecutive numbering.
    ''' </summary>
    HeatCool = 1100

#End Region

#Region "KNX - 1 Bit CONTROLS"
    ''' <summary>
    ''' Each control type is its 1-bit counterpart plus 1000. For example, Switch_Control 2001 =
    ''' Switch 1001 + 1000, and this holds through Invert_Control 2012 = Invert 1012 + 1000.
    ''' </summary>
    Switch_Control = 2001
    Boolean_Control = 2002
    Enable_Control = 2003
    Ramp_Control = 2004
    Alarm_Control = 2005
    Binary_Control = 2006
    Step_Control = 2007
    Direction1_Control = 2008
    Direction2_Control = 2009
    Start_Control = 2010
    State_Control = 2011
    Invert_Control = 2012
#End Region

#Region "KNX - 4 Bit CONTROLS"
    ''' <summary>
    ''' The 4-bit step controls reuse the subtypes of [Step] 1007 and UpDown 1008 under main group
    ''' 3.
    ''' </summary>
    Dimming_Step = 3007
    Blinds_Step = 3008
#End Region

#Region "KNX - 1 Byte DataPoint Types"
    ''' <summary>
    ''' This region spans main groups 4, 5 and 6, so the group number alone does not give the byte
    ''' width.
    ''' </summary>
    OneOctet_Ascii = 4001
    OneOctet_Ascii_8859 = 4002
    OneOctet_Scale100 = 5001
    OneOctet_Scale360 = 5003
    OneOctet_Scale255 = 5004
    OneOctet_Tariff = 5008
    OneOctet_Unscaled = 5010
    OneOctet_Signed_Percent = 6001
    OneOctet_Signed_Count = 6010
    OneOctet_StatusWithMode = 6020

#End Region

#Region "KNX - 2 Byte DataPoint Types"
    ''' <summary>
    ''' Main groups 7, 8 and 9 make up this region. For example, TwoOctet_Value_Temp 9001 \ 1000 =
    ''' 9.
    ''' </summary>
    TwoOctet_Unsigned = 7001
    TwoOctet_TimePeriodMsec = 7002
    TwoOctet_TimePeriod10Msec = 7003
    TwoOctet_TimePeriod100Msec = 7004
    TwoOctet_TimePeriodSec = 7005
    TwoOctet_TimePeriodMin = 7006
    TwoOctet_TimePeriodHrs = 7007
    TwoOctet_PropData = 7010
    TwoOctet_LengthMm = 7011
    TwoOctet_CurrentMa = 7012
    TwoOctet_Brightness = 7013
    TwoOctet_Signed = 8001
    TwoOctet_DeltaTimeMsec = 8002
    TwoOctet_DeltaTime10Msec = 8003
    TwoOctet_DeltaTime100Msec = 8004
    TwoOctet_DeltaTimeSec = 8005
    TwoOctet_DeltaTimeMin = 8006
    TwoOctet_DeltaTimeHrs = 8007
    TwoOctet_Percent = 8010
    TwoOctet_Angle = 8011
    TwoOctet_Value_Temp = 9001
    TwoOctet_Value_TempD = 9002
    TwoOctet_Value_TempA = 9003
    TwoOctet_Value_Lux = 9004
    TwoOctet_Value_WindSpeed = 9005
    TwoOctet_Value_Pressure = 9006
    TwoOctet_Value_Humidity = 9007
    TwoOctet_Value_AirQuality = 9008
    TwoOctet_Value_Volt = 9020
    TwoOctet_Value_Current = 9021
    TwoOctet_Value_PowerDensity = 9022
    TwoOctet_Value_KelvinPercent = 9023
    TwoOctet_Value_Power = 9024
    TwoOctet_Value_VolumeFlow = 9025
    TwoOctet_Value_Rain = 9026
    TwoOctet_Value_TempF = 9027
    TwoOctet_Value_WindSpeedKMH = 9028
#End Region

#Region "KNX - 3 Byte DataPoint Types"
    ''' <summary>
    ''' The encoding extends to two-digit groups: 10001 \ 1000 = 10 and 11001 \ 1000 = 11.
    ''' </summary>
    ThreeOctet_Time_Of_Day = 10001
    ThreeOctet_Date = 11001
#End Region

#Region "KNX - 4 Byte DataPoint Types"
    FourOctet_Unsigned = 12001
    FourOctet_Signed = 13001
    FourOctet_ActiveEnergy = 13010
    FourOctet_ApperantEnergy = 13011
    FourOctet_ReactiveEnergy = 13012
    FourOctet_ActiveEnergyKWH = 13013
    FourOctet_ApparantEnergyKVAH = 13014
    FourOctet_ReactiveEnergyKVARH = 13015
    ''' <summary>
    ''' The float group starts at subtype 000, so 14000 Mod 1000 = 0 is a valid subtype here, unlike
    ''' in the other groups.
    ''' </summary>
    FourOctet_Float_Value_Acceleration = 14000
    FourOctet_Float_Value_Acceleration_Angular = 14001
    FourOctet_Float_Value_Activation_Energy = 14002
    FourOctet_Float_Value_Activity = 14003
    FourOctet_Float_Value_Mol = 14004
    FourOctet_Float_Value_Amplitude = 14005
    FourOctet_Float_Value_AngleRad = 14006
    FourOctet_Float_Value_AngleDeg = 14007
    FourOctet_Float_Value_Angular_Momentum = 14008
    FourOctet_Float_Value_Angular_Velocity = 14009
    FourOctet_Float_Value_Area = 14010
    FourOctet_Float_Value_Capacitance = 14011
    FourOctet_Float_Value_Charge_DensitySurface = 14012
    FourOctet_Float_Value_Charge_DensityVolume = 14013
    FourOctet_Float_Value_Compressibility = 14014
    FourOctet_Float_Value_Conductance = 14015
    FourOctet_Float_Value_Electrical_Conductivity = 14016
    FourOctet_Float_Value_Density = 14017
    FourOctet_Float_Value_Electric_Charge = 14018
    FourOctet_Float_Value_Electric_Current = 14019
    FourOctet_Float_Value_Electric_CurrentDensity = 14020
    FourOctet_Float_Value_Electric_DipoleMoment = 14021
    FourOctet_Float_Value_Electric_Displacement = 14022
    FourOctet_Float_Value_Electric_FieldStrength = 14023
    FourOctet_Float_Value_Electric_Flux = 14024
    FourOctet_Float_Value_Electric_FluxDensity = 14025
    FourOctet_Float_Value_Electric_Polarization = 14026
    FourOctet_Float_Value_Electric_Potential = 14027
    FourOctet_Float_Value_Electric_PotentialDifference = 14028
    FourOctet_Float_Value_ElectromagneticMoment = 14029
    FourOctet_Float_Value_Electromotive_Force = 14030
    FourOctet_Float_Value_Energy = 14031
    FourOctet_Float_Value_Force = 14032
    FourOctet_Float_Value_Frequency = 14033
    FourOctet_Float_Value_Angular_Frequency = 14034
    FourOctet_Float_Value_Heat_Capacity = 14035
    FourOctet_Float_Value_Heat_FlowRate = 14036
    FourOctet_Float_Value_Heat_Quantity = 14037
    FourOctet_Float_Value_Impedance = 14038
    FourOctet_Float_Value_Length = 14039
    FourOctet_Float_Value_Light_Quantity = 14040
    FourOctet_Float_Value_Luminance = 14041
    FourOctet_Float_Value_Luminous_Flux = 14042
    FourOctet_Float_Value_Luminous_Intensity = 14043
    FourOctet_Float_Value_Magnetic_FieldStrength = 14044
    FourOctet_Float_Value_Magnetic_Flux = 14045
    FourOctet_Float_Value_Magnetic_FluxDensity = 14046
    FourOctet_Float_Value_Magnetic_Moment = 14047
    FourOctet_Float_Value_Magnetic_Polarization = 14048
    FourOctet_Float_Value_Magnetization = 14049
    FourOctet_Float_Value_MagnetomotiveForce = 14050
    FourOctet_Float_Value_Mass = 14051
    FourOctet_Float_Value_MassFlux = 14052
    FourOctet_Float_Value_Momentum = 14053
    FourOctet_Float_Value_Phase_AngleRad = 14054
    FourOctet_Float_Value_Phase_AngleDeg = 14055
    FourOctet_Float_Value_Power = 14056
    FourOctet_Float_Value_Power_Factor = 14057
    FourOctet_Float_Value_Pressure = 14058
    FourOctet_Float_Value_Reactance = 14059
    FourOctet_Float_Value_Resistance = 14060
    FourOctet_Float_Value_Resistivity = 14061
    FourOctet_Float_Value_SelfInductance = 14062
    FourOctet_Float_Value_SolidAngle = 14063
    FourOctet_Float_Value_Sound_Intensity = 14064
    FourOctet_Float_Value_Speed = 14065
    FourOctet_Float_Value_Stress = 14066
    FourOctet_Float_Value_Surface_Tension = 14067
    FourOctet_Float_Value_Common_Temperature = 14068
    FourOctet_Float_Value_Absolute_Temperature = 14069
    FourOctet_Float_Value_TemperatureDifference = 14070
    FourOctet_Float_Value_Thermal_Capacity = 14071
    FourOctet_Float_Value_Thermal_Conductivity = 14072
    FourOctet_Float_Value_ThermoelectricPower = 14073
    FourOctet_Float_Value_Time = 14074
    FourOctet_Float_Value_Torque = 14075
    FourOctet_Float_Value_Volume = 14076
    FourOctet_Float_Value_Volume_Flux = 14077
    FourOctet_Float_Value_Weight = 14078
    FourOctet_Float_Value_Work = 14079
    FourOctet_AccessData = 15000
#End Region

#Region "KNX - Variable DataPoint Types"
    Ascii_String = 16000
    Ascii_8859_String = 16001
#End Region

#Region "KNX - 6 byte DataPoint types"
    ''' <summary>
    ''' Main groups 17, 18 and 19 each have one member, each at subtype 001.
    ''' </summary>
    OneOctet_Scene_Number = 17001
    OneOctet_Scene_Control = 18001
    FourOctet_DateTime = 19001

#End Region

#Region "Thermostat - Custom Revised Enhanced DPT's"
    ''' <summary>
    ''' Group 20 holds three thermostat mode types. OneOctet_HVAC_Mode 20102 has subtype 102 (20102
    ''' Mod 1000).
    ''' </summary>
    OneOctet_Building_Mode = 20002
    OneOctet_Occupancy_Mode = 20003
    OneOctet_HVAC_Mode = 20102
#End Region
End Enum

''' <summary>
''' The members take implicit values 0, 1 and 2, so an uninitialized variable of this type is
''' [Default]. The brackets let a keyword serve as a member name.
''' </summary>
Public Enum enumKNXActions
    [Default]
    Control
    Status
End Enum
