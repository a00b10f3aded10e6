
''' <summary>
''' Enumerations of integer codes used as typed values in interop calls: marker group kinds,
''' currency layouts, publish and view modes, ranges, ribbon tabs, stock icons and task priorities.
''' Each enumeration lists its codes explicitly, and all but MmMapMarkerGroupType and MmViewMode end
''' with a pair of LOWER and UPPER members that reuse the first and last valid codes as inclusive
''' bounds. Because those bound members duplicate other values, Enum.GetName or ToString on such a
''' value may return either name. MmMapMarkerGroupType itself runs from 1 to 10 with no zero member,
''' so a default-initialized variable of this type matches none of its names.
''' </summary>
Public Enum MmMapMarkerGroupType
    
    mmMapMarkerGroupTypeFillColor = 1
    
    mmMapMarkerGroupTypeTextColor = 2
    
    mmMapMarkerGroupTypePriority = 3
    
    mmMapMarkerGroupTypePercentageComplete = 4
    
    mmMapMarkerGroupTypeSingleIcon = 5
    
    mmMapMarkerGroupTypeIcon = 6
    
    mmMapMarkerGroupTypeResource = 7
    
    mmMapMarkerGroupTypeCategory = 8
    
    mmMapMarkerGroupTypeTextLabel = 9
    
    mmMapMarkerGroupTypeSingleTextLabel = 10
End Enum

''' <summary>
''' Each name spells the order of the parts of a negative amount: Parenthesis, Sign, Symbol, Number
''' and Space. For example, mmNegativeCurrencySymbolSpaceSignNumber (13) puts the symbol first, then
''' a space, the sign and the number.
''' </summary>
Public Enum MmNegativeCurrencyRepresentation
    
    mmNegativeCurrencyParenthesisSymbolNumber = 1
    
    mmNegativeCurrencySignSymbolNumber = 2
    
    mmNegativeCurrencySymbolSignNumber = 3
    
    mmNegativeCurrencySymbolNumberSign = 4
    
    mmNegativeCurrencyParenthesisNumberSymbol = 5
    
    mmNegativeCurrencySignNumberSymbol = 6
    
    mmNegativeCurrencyNumberSignSymbol = 7
    
    mmNegativeCurrencyNumberSymbolSign = 8
    
    mmNegativeCurrencySignNumberSpaceSymbol = 9
    
    mmNegativeCurrencySignSymbolSpaceNumber = 10
    
    mmNegativeCurrencyNumberSpaceSymbolSign = 11
    
    mmNegativeCurrencySymbolSpaceNumberSign = 12
    
    mmNegativeCurrencySymbolSpaceSignNumber = 13
    
    mmNegativeCurrencyNumberSignSpaceSymbol = 14
    
    mmNegativeCurrencyParenthesisSymbolSpaceNumber = 15
    
    mmNegativeCurrencyParenthesisNumberSpaceSymbol = 16
    
    ''' <summary>
    ''' The bounds repeat codes 1 and 16, so an inclusive check between them accepts all sixteen
    ''' layouts; 16 passes and 17 fails.
    ''' </summary>
    MM_NEGATIVE_CURRENCY_REPRESENTATION_LOWER_ENUM = 1
    
    MM_NEGATIVE_CURRENCY_REPRESENTATION_UPPER_ENUM = 16
End Enum

''' <summary>
''' Positive layouts carry no sign or parentheses, so only the order of symbol and number and an
''' optional space vary.
''' </summary>
Public Enum MmPositiveCurrencyRepresentation
    
    mmPositiveCurrencySymbolNumber = 1
    
    mmPositiveCurrencyNumberSymbol = 2
    
    mmPositiveCurrencySymbolSpaceNumber = 3
    
    mmPositiveCurrencyNumberSpaceSymbol = 4
    
    ''' <summary>
    ''' Inclusive bounds 1 to 4, equal to the first and last layouts.
    ''' </summary>
    MM_POSITIVE_CURRENCY_REPRESENTATION_LOWER_ENUM = 1
    
    MM_POSITIVE_CURRENCY_REPRESENTATION_UPPER_ENUM = 4
End Enum

''' <summary>
''' Unlike most enumerations here, this one starts at 0 with a None member, so a zero-initialized
''' field already holds MmPublishViewModeNone.
''' </summary>
Public Enum MmPublishViewMode
    
    MmPublishViewModeNone = 0
    
    MmPublishViewModeMap = 1
    
    MmPublishViewModeGantt = 2
    
    MmPublishViewModeIcon = 3
    
    MmPublishViewModeTag = 4
    
    MmPublishViewModePresentation = 5
    
    ''' <summary>
    ''' The lower bound is 0, so None counts as in range.
    ''' </summary>
    MM_PUBLISH_VIEW_MODE_LOWER_ENUM = 0
    
    MM_PUBLISH_VIEW_MODE_UPPER_ENUM = 5
End Enum

''' <summary>
''' No member has the value 0, so an unassigned MmRange variable holds a value outside the bounds 1
''' to 6.
''' </summary>
Public Enum MmRange
    
    mmRangeAll = 1
    
    mmRangeAllTopics = 2
    
    mmRangeAllBoundaries = 3
    
    mmRangeAllRelationships = 4
    
    mmRangeAllBackgroundObjects = 5
    
    mmRangeAllDataModelObjectsSets = 6
    
    MM_RANGE_LOWER_ENUM = 1
    
    MM_RANGE_UPPER_ENUM = 6
End Enum

''' <summary>
''' Tab codes run consecutively from 1 to 15 with no gaps, matching the bound members below.
''' </summary>
Public Enum MmRibbonTab
    
    mmRibbonTabHome = 1
    
    mmRibbonTabTopic = 2
    
    mmRibbonTabFormat = 3
    
    mmRibbonTabReview = 4
    
    mmRibbonTabView = 5
    
    mmRibbonTabTools = 6
    
    mmRibbonTabExport = 7
    
    mmRibbonTabPrintPreview = 8
    
    mmRibbonTabMultimapView = 9
    
    mmRibbonTabMapStyle = 10
    
    mmRibbonTabDeveloper = 11
    
    mmRibbonTabAdvanced = 12
    
    mmRibbonTabTask = 13
    
    mmRibbonTabSchedulingView = 14
    
    mmRibbonTabDesign = 15
    
    MM_RIBBON_TAB_LOWER_ENUM = 1
    
    MM_RIBBON_TAB_UPPER_ENUM = 15
End Enum

''' <summary>
''' Icon codes run consecutively from 1 to 71, and Unknown takes code 1.
''' </summary>
Public Enum MmStockIcon
    
    mmStockIconUnknown = 1
    
    mmStockIconSmileyHappy = 2
    
    mmStockIconSmileyNeutral = 3
    
    mmStockIconSmileySad = 4
    
    mmStockIconSmileyAngry = 5
    
    mmStockIconSmileyScreaming = 6
    
    mmStockIconClock = 7
    
    mmStockIconCalendar = 8
    
    mmStockIconLetter = 9
    
    mmStockIconEmail = 10
    
    mmStockIconMailbox = 11
    
    mmStockIconMegaphone = 12
    
    mmStockIconHouse = 13
    
    mmStockIconRolodex = 14
    
    mmStockIconDollar = 15
    
    mmStockIconEuro = 16
    
    mmStockIconFlagRed = 17
    
    mmStockIconFlagBlue = 18
    
    mmStockIconFlagGreen = 19
    
    mmStockIconFlagBlack = 20
    
    mmStockIconFlagOrange = 21
    
    mmStockIconFlagYellow = 22
    
    mmStockIconFlagPurple = 23
    
    mmStockIconTrafficLightsRed = 24
    
    mmStockIconMarker1 = 25
    
    mmStockIconMarker2 = 26
    
    mmStockIconMarker3 = 27
    
    mmStockIconMarker4 = 28
    
    mmStockIconMarker5 = 29
    
    mmStockIconMarker6 = 30
    
    mmStockIconMarker7 = 31
    
    mmStockIconResource1 = 32
    
    mmStockIconResource2 = 33
    
    mmStockIconPadlockLocked = 34
    
    mmStockIconPadlockUnlocked = 35
    
    mmStockIconArrowUp = 36
    
    mmStockIconArrowRight = 37
    
    mmStockIconTwoEndArrow = 38
    
    mmStockIconPhone = 39
    
    mmStockIconCellphone = 40
    
    mmStockIconCamera = 41
    
    mmStockIconFax = 42
    
    mmStockIconStop = 43
    
    mmStockIconExclamationMark = 44
    
    mmStockIconQuestionMark = 45
    
    mmStockIconThumbsUp = 46
    
    mmStockIconOnHold = 47
    
    mmStockIconHourglass = 48
    
    mmStockIconEmergency = 49
    
    mmStockIconNoEntry = 50
    
    mmStockIconBomb = 51
    
    mmStockIconKey = 52
    
    mmStockIconGlasses = 53
    
    mmStockIconJudgeHammer = 54
    
    mmStockIconRocket = 55
    
    mmStockIconScales = 56
    
    mmStockIconRedo = 57
    
    mmStockIconLightbulb = 58
    
    mmStockIconCoffeeCup = 59
    
    mmStockIconTwoFeet = 60
    
    mmStockIconMeeting = 61
    
    mmStockIconCheck = 62
    
    mmStockIconNote = 63
    
    mmStockIconThumbsDown = 64
    
    mmStockIconArrowLeft = 65
    
    mmStockIconArrowDown = 66
    
    mmStockIconBook = 67
    
    mmStockIconMagnifyingGlass = 68
    
    mmStockIconBrokenConnection = 69
    
    mmStockIconInformation = 70
    
    mmStockIconFolder = 71
    
    ''' <summary>
    ''' The lower bound is 2 rather than 1, so an inclusive check from 2 to 71 accepts the 70 named
    ''' icons and rejects mmStockIconUnknown.
    ''' </summary>
    MM_STOCK_ICON_LOWER_ENUM = 2
    
    MM_STOCK_ICON_UPPER_ENUM = 71
End Enum

''' <summary>
''' Code 0 means no priority; codes 1 to 9 are numbered priorities.
''' </summary>
Public Enum MmTaskPriority
    
    mmTaskPriorityNone = 0
    
    mmTaskPriority1 = 1
    
    mmTaskPriority2 = 2
    
    mmTaskPriority3 = 3
    
    mmTaskPriority4 = 4
    
    mmTaskPriority5 = 5
    
    mmTaskPriority6 = 6
    
    mmTaskPriority7 = 7
    
    mmTaskPriority8 = 8
    
    mmTaskPriority9 = 9
    
    ''' <summary>
    ''' The bounds 0 to 9 include mmTaskPriorityNone, so clearing a priority stays in range.
    ''' </summary>
    MM_TASK_PRIORITY_LOWER_ENUM = 0
    
    MM_TASK_PRIORITY_UPPER_ENUM = 9
End Enum

''' <summary>
''' No LOWER or UPPER members are declared here; valid codes are 1 to 6, and 0 matches no member.
''' </summary>
Public Enum MmViewMode
    
    mmViewModeMapView = 1
    
    mmViewModeOutlineView = 2
    
    mmViewModePrintPreview = 3
    
    mmViewModeStyleEditor = 4
    
    mmViewModeMultimapWorkspace = 5
    
    mmViewModeIndexView = 6
End Enum
