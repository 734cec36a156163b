' Environments numbered from 1, so a default 0 matches no member.
Namespace ObvoLio.Share
Public Enum ElvoBexEnvironment
    Dev = 1
    TestAu = 2
    LiveAu = 3
    LiveBAu = 4
    LiveUk = 5
    TestUk = 6
    LiveUs = 7
    TestUs = 8
End Enum
End Namespace
