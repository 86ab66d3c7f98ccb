(Sample two-tool job: T1 6mm flat endmill cuts a rectangle, T2 V-bit engraves a line and an arc)
G21 G90 G17
T1 M6
S18000 M3
G0 Z5
G0 X0 Y0
G1 Z-2 F300
G1 X40 Y0 F1200
G1 X40 Y30
G1 X0 Y30
G1 X0 Y0
G0 Z5
T2 M6
S18000 M3
G0 X5 Y15
G1 Z-1 F300
G1 X30 Y15 F800
G2 X35 Y20 I0 J5
G0 Z5
M5
M30
