''' <summary>
''' Value type bundling position, velocity, mass, radius, counters, color and a flag.
''' </summary>
Friend Structure ObjectB
    Public Radius, x, y, z, Vx, Vy, VxS, VyS, ang, Mass As Single
    Public InBuca, Tocco1, Tocco2, Tocco3, Sponde, SpondeTot As Integer
    Public Colore As System.Drawing.Color
    Public IsWhite As Boolean
End Structure
