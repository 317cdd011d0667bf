/*
 * Stand-in for QuiQChargerEncryptLib.dll, the event-traffic cipher, built as
 * libQuiQChargerEncryptLib.dll.so beside the assemblies. DecryptByteStream is a plain byte
 * transform that is its own inverse (each byte is XORed with a position-dependent key byte), so
 * the same call decrypts records read from the charger and encrypts records written to it. The
 * charger stand-in applies the same transform.
 */
void DecryptByteStream(const unsigned char *in, int len, unsigned char *out) {
    for (int i = 0; i < len; i++) out[i] = in[i] ^ (unsigned char)(0xA5 + 31 * i);
}
