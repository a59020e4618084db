' Registration channels; CalcCost gives Web a 10% discount, Phone none.
Namespace PriviRex.Schedule
    Public Enum RegistrationType As Integer
        Web = 1
        Phone = 2
    End Enum
End Namespace
