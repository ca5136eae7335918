' UnitClass.AIUnitGoal: 0 = none.
Public Enum AIUnitGoalType
    DoEventAction = 1
End Enum
