' Names every kind of display item as one integer-backed enumeration. None marks the absence of an
' item.
Option Explicit On

Public Enum DisplayItem
    ''' <summary>
    ''' None is -1, so Background takes 0 and each later member counts up by one, for example
    ''' FixedBackground is 1. The blank lines do not reset the numbering.
    ''' </summary>
    None = -1
    Background
    FixedBackground
    UserBackground
    LiftState
    LiftDir
    WeekMessage
    DateMessage
    TimeMessage
    FloorMessage
    FloorDecriptionMessage

    DefaultUserBackground
    CELogo
    CeMessage
    CustomerLogo
    SerialNumber
    Capacity
    Persons
    Temperature
    LiftStateMessage
    SplashScreen
    ScreenSaver
    JollyMessage
    JollyImage
    JollyAnimation
    RemMessage
    WarningMessage

    BuildYear
    Brand
    AnalogueClock
    PlayList

    ComfortText
    DefinedRect
    Title
    Labels
    User
    Gear
    Alarm
    DateMsg
    TimeMsg
    VocJam
    SelFloor
    KeyFloor
    DoorState
    JamFloor
    Weigth
    Load
    DrawLines
    PhasingState
    TrainName

End Enum
