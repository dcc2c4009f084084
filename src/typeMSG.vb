''' <summary>
''' Pictures of msg.Alert: 1 to 4 are msg01.ico to msg04.ico under ImageDir (2 is the warning of the
''' save forms, 4 the question of msg.Question).
''' </summary>
Public Enum typeMSG As Byte
    Critical = 1
    Information = 3
End Enum
