' Numbers board positions: main board -1, slots 0 to 9 as themselves, power supplies 11 and 12;
' slot values double as indexes into the slot collection.
Partial Public Class Mainframe
    Partial Public Class Board
        Public Enum BoardLocation As Int32
            Main = -1
            Slot0 = 0
            Slot1 = 1
            Slot2 = 2
            Slot3 = 3
            Slot4 = 4
            Slot5 = 5
            Slot6 = 6
            Slot7 = 7
            Slot8 = 8
            Slot9 = 9
            HpPSU = 11
            LpPSU = 12
        End Enum
    End Class
End Class
