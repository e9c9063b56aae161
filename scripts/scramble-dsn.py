#!/usr/bin/env python3
# Scrambles a connection string the way the service reads its Dsn setting back
# (StringExtensions.DecryptFromb64, EncryptedScrambling): 3DES-CBC, zero IV, PKCS#5 padding, with
# the key CryptDeriveKey(CALG_3DES) derives from the MD5 of the key constant (trailing NUL
# included); base64. Usage: scripts/scramble-dsn.py "Provider=SQLOLEDB;Data Source=..."
import hashlib, subprocess, sys, base64
key = b"SCRAMBLING_KEY_PLACEHOLDER\0"
h = hashlib.md5(key).digest()
b1 = bytes(0x36 ^ (h[i] if i < 16 else 0) for i in range(64))
b2 = bytes(0x5C ^ (h[i] if i < 16 else 0) for i in range(64))
k = (hashlib.md5(b1).digest() + hashlib.md5(b2).digest())[:24]
out = subprocess.run(["openssl", "enc", "-des-ede3-cbc", "-K", k.hex(), "-iv", "0000000000000000"], input=sys.argv[1].encode(), capture_output=True, check=True).stdout
print(base64.b64encode(out).decode())
