' Byte-sized enumeration of four line kinds: miss, skip, kill and link.
Namespace Linkers
Friend Enum LineType As Byte
    miss
    skip
    kill
    link
End Enum
End Namespace
