' Numbers the hash and keyed-MAC algorithms from zero, MD5 through MACTripleDES.
Namespace Cryptography
  Public Enum HashAlgorithmEnum
    MD5 = 0
    SHA1 = 1
    SHA256 = 2
    SHA384 = 3
    SHA512 = 4
    HMACSHA1 = 5
    MACTripleDES = 6
  End Enum
End Namespace
