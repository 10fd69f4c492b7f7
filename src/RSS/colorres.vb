Namespace RSS
'bit depth of the image displayed on the screen
Public Enum ColorRes
    ''' <summary>
    ''' Values are assigned explicitly and do not follow declaration or bit-depth order.
    ''' </summary>
    bipolar = 0
    tenbit = 4
    twelvebit = 1
    twelvebitB = 7
    fourteenbit = 8
End Enum
End Namespace
