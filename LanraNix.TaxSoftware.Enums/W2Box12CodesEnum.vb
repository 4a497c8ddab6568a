''' <summary>
''' The W-2 box 12 codes. The validators accept the member names; None, NA and Nothing1 (value 0) stand
''' for a blank code.
''' </summary>
Public Enum W2Box12CodesEnum
    None = 0
    NA = 0
    Nothing1 = 0
    A
    B
    C
    D
    E
    F
    G
    H
    J
    K
    L
    M
    N
    P
    Q
    R
    S
    T
    V
    W
    Y
    Z
    AA
    BB
    DD
    EE
    FF
    GG
    HH
    II
    TA
    TP
    TT
End Enum
