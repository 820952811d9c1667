' Defines byte-sized enumerations for text justification and two screen ratio options.
Imports SlimDX
Imports SlimDX.Direct3D9
Imports SlimDX.Windows

Friend Enum TextJust As Byte
  Center = 0
  Left = 1
  Right = 2
End Enum

Friend Enum RatioScreen As Byte
  Dim43 = 0
  Dim169 = 1
End Enum
