''' <summary>
''' What ProcessingClass.PlayCardByUnit hands back: the outcome of a unit playing an action card,
''' an OrderResult like the other orders' (OK once the card's event has run and its costs are paid).
''' </summary>
Public Class TryActionCardUnitClass
    Inherits OrderResult
End Class
