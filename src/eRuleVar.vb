' Named slots of DataClass.RuleVar: the four slots between the named rules 971 and 976 that no file names.
Public Enum eRuleVar
    ProductionPointReformRule = 972
    enemyWithdrawalInterceptionRoundsLimit = 973
    MovingInLowVigorPenaltyModus = 974
    RationChangeDropVigorRate = 975
End Enum
