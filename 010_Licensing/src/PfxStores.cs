/*
 * Loads two kinds of certificate store and serves their certificates and keys through the PfxStore
 * overrides. Pkcs7Store reads a PKCS#7 blob, optionally from a file and optionally wrapped in PEM
 * markers, adds its certificates to the inherited O list and reorders them into a linked chain.
 * Pkcs12Store walks a PFX, unpacking plain and password-encrypted sections into certificate
 * entries and still-encrypted private key entries, which are paired later by equal LocalKeyId.
 * Keys are decrypted on demand with the password kept from Load, and each decrypting call
 * refreshes the shared keyAlgorithm field that later branches read.
 */
namespace Licensing {
using System;

/// <summary>
/// Certificate-only store: it holds no private keys, so lookups return certificate data alone.
/// </summary>
internal sealed class Pkcs7Store : PfxStore, IKeyStore {
  protected internal Pkcs7Store() :  base() {}

  public override void Load(int storeType, byte[] store, String password) {
    // With storeType 11 the incoming bytes are used to build a TempFile and the file's whole
    // contents replace store before any parsing.
    if (storeType == 11) {
      TempFile hfile = new TempFile(StringUtil.jc(store));
      if (!hfile.Exists()) {
        // A missing file fails early with 303, before any read is attempted.
        throw new Http2Exception(303, "Could not open file (" + hfile.GetName() + ").");
      }
      ByteBuffer bs = new ByteBuffer();
      // Reads in 64 KiB chunks, appending each chunk until the stream's read call returns zero or
      // less.
      byte[] buf = new byte[1024*64];
      int j = 0;
      try {
        FileByteStream cin = new FileByteStream(hfile);
        while ((j = cin.Ht(buf)) > 0) {
          bs.AppendRange(buf, 0, j);
        }
        cin.HI();
      } catch (Exception) {
        // Any failure while reading is reported as 305 and the underlying exception is not kept.
        throw new Http2Exception(305, "Could not read file (" + hfile.GetName() + ").");
      }
      store = bs.ToArray();
    }

    byte[] p7bIdBytes = StringUtil.jq("-----BEGIN PKCS7-----");
    byte[] p7bLengthBytes = StringUtil.jq("-----END PKCS7-----");
    // PEM armour is handled only when the header sits at byte 0; otherwise the bytes are passed to
    // Parse as they are.
    if (ByteBuffer.MatchesAt(p7bIdBytes, 0, store, 0, p7bIdBytes.Length)) {
      int startIndex = p7bIdBytes.Length;
      // Skips the CR and LF bytes right after the header. For "-----BEGIN
      // PKCS7-----\r\nABC\r\n-----END PKCS7-----" the header is 21 bytes, so startIndex moves from
      // 21 to 23.
      while (startIndex < store.Length && (store[startIndex] == 13 || store[startIndex] == 10)) {
        startIndex++;
      }
      // The last END marker is used, so any text after an earlier END marker stays in the slice.
      int endIndex = ByteBuffer.LastIndexOfBytes(store, p7bLengthBytes);
      if (endIndex < 0) {
        throw new Http2Exception(0, "Cannot find '-----END PKCS7-----' in the P7B file.");
      }
      // Steps back from the marker over trailing CR and LF. In the example END is at 28, and
      // endIndex goes to 27 and then down to 25, so the slice has length 25-23+1=3, which is
      // "ABC". Line breaks inside the body are kept.
      endIndex--;
      while (endIndex >= 0 && (store[endIndex] == 13 || store[endIndex] == 10)) {
        endIndex--;
      }
      store = StringUtil.s(StringUtil.q(store, startIndex, endIndex - startIndex + 1));
    }

    Parse(store);
  }

  /// <summary>
  /// Certificates are read from the IssuerUniqueId collection of the decoded TbsCertificate. Each
  /// one gets its pO value as LocalKeyId and is appended to O, and the chain is sorted only after
  /// all of them are added.
  /// </summary>
  private void Parse(byte[] blob)  {
    CIF content = new CIF();
    content.V(blob);

    // Any other decoded content type is rejected with 271, so nothing is added to O.
    if (!(content.t.k is TbsCertificate))
      throw new Http2Exception(271, "Blob is not a correct PKCS7 structure.");

    TbsCertificate ck = (TbsCertificate)content.t.k;
    for (int i = 0; i < ck.IssuerUniqueId.b(); i++) {
      CertificateEntry entry = new CertificateEntry();
      entry.Certificate = (CII)ck.IssuerUniqueId.p(i);
      entry.LocalKeyId = PfxStore.pO(entry.Certificate);
      this.O.Add(entry);
    }

    this.SortChain(this.O);
  }

   /// <summary>
   /// Rebuilds the list around its first entry. Entries are prepended while an issuer link is
   /// found, and then appended after that first entry while a subject link is found. For A,B,C
   /// where A's ps equals C's pO and C's ps equals B's pO, the result is B,C,A. Entries that link
   /// to neither end are dropped when the list is refilled.
   /// </summary>
   private void SortChain(AttributeList entries) {
     if (entries.CountItems() <= 1) {
       return;
     }

     AttributeList chain = new AttributeList();

     CertificateEntry current = (CertificateEntry)entries.GetItem(0);
     entries.RemoveAtIndex(0);
     chain.Add(current);
     while (true) {
       // Each match is removed from entries, so every loop ends even when a certificate's ps
       // equals its own pO.
       CertificateEntry issuer = this.TakeLinked(current, entries, true);
       if (issuer != null) {
         current = issuer;
         chain.InsertAt(current, 0);
       } else {
         break;
       }
     }
     // The last chain item is always the original first entry, since the first loop only prepends.
     current = (CertificateEntry)chain.GetItem(chain.CountItems() - 1);
     while (true) {
       CertificateEntry subject = this.TakeLinked(current, entries, false);
       if (subject != null) {
         current = subject;
         chain.Add(current);
       } else {
         break;
       }
     }
     entries.Clear();
     for (int i = 0; i < chain.CountItems(); i++) {
       entries.Add(chain.GetItem(i));
     }
   }

   /// <summary>
   /// Returns and removes the first candidate whose pO equals entry's ps (findIssuer) or whose ps
   /// equals entry's pO. It returns null when nothing matches.
   /// </summary>
   private CertificateEntry TakeLinked(CertificateEntry entry, AttributeList entries, bool findIssuer) {
     string subjectName = PfxStore.pO(entry.Certificate);
     string issuerName = ps(entry.Certificate);
     if (findIssuer) {
       for (int i = 0; i < entries.CountItems(); i++) {
         CertificateEntry candidate = (CertificateEntry)entries.GetItem(i);
         string candidateSubject = PfxStore.pO(candidate.Certificate);
         if (issuerName.Equals(candidateSubject)) {
           entries.RemoveAtIndex(i);
           return candidate;
         }
       }
     } else {
       for (int i = 0; i < entries.CountItems(); i++) {
         CertificateEntry candidate = (CertificateEntry)entries.GetItem(i);
         string candidateIssuer = ps(candidate.Certificate);
         if (subjectName.Equals(candidateIssuer)) {
           entries.RemoveAtIndex(i);
           return candidate;
         }
       }
     }
     return null;
   }

  /// <summary>
  /// Scans every entry with these precedences: "*" leaves the last entry; an exact match, direct or
  /// after CertificateHelper.mg on both names, wins over earlier picks; a case-insensitive
  /// substring match counts only while nothing is chosen yet; a true StringUtil.W result for
  /// certBytes overrides the name checks for that entry.
  /// </summary>
  public override CertificateData FindCertificate(String subject, byte[] certBytes) {
    CertificateEntry found = null;
    for (int i = 0; i < this.O.CountItems(); i++) {
      CertificateEntry entry = (CertificateEntry)this.O.GetItem(i);
      String name = PfxStore.pO(entry.Certificate);
      if (subject.Equals("*")) {
        found = entry;
      }
      else if (StringUtil.qh(name, subject) || StringUtil.qh(CertificateHelper.mg(name), CertificateHelper.mg(subject))) {
        found = entry;
      }
      else if (found == null && (name.ToLower().IndexOf(subject.ToLower()) > -1 || CertificateHelper.mg(name).ToLower().IndexOf(CertificateHelper.mg(subject.ToLower())) > -1)) {
        found = entry;
      }
      if (StringUtil.W(certBytes, this.g(entry.Certificate))) {
        found = entry;
      }
    }

    CertificateData data = new CertificateData();
    if (found != null) {
      // eim and eio are set only on success, so a failed lookup leaves their previous values in
      // place.
      eim = PfxStore.pO(found.Certificate);
      byte[] encoded = this.g(found.Certificate);
      data.g(encoded);
      data.n(n(found.Certificate));
      data.X(X(found.Certificate));
      data.J(J(found.Certificate));
      data.ps(ps(found.Certificate));
      data.p(pp(found.Certificate));
      data.pp(found.LocalKeyId);
      data.pA(pB(found.Certificate));
      data.pB(pk(found.Certificate));
      data.pk(pL(found.Certificate));
      data.pL(pg(found.Certificate));
      data.pg(eim);
      data.s(PfxStore.pQ(found.Certificate));
      // The three digests are computed over the same encoded bytes that are passed to data.g.
      data.pO(CertificateHelper.yr("MD5", encoded));
      data.pQ(CertificateHelper.yr("SHA1", encoded));
      data.pm(CertificateHelper.yr("SHA256", encoded));
      data.pn(pm(found.Certificate));
      data.pE(found.FriendlyName);
    } else {
      // Throws 272 instead of returning empty data, so callers never see a blank CertificateData.
      throw new Http2Exception(272, "Cannot find specified certificate.");
    }

    eio = data.q();
    return data;
  }
}

/// <summary>
/// A certificate together with the LocalKeyId and FriendlyName used to pair it with a key and to
/// label it. Both strings default to "" when the attribute is absent.
/// </summary>
internal sealed class CertificateEntry {
  internal bool Flagged = false;
  internal String LocalKeyId = "";
  internal String FriendlyName = "";
  internal CII Certificate = null;

  public CertificateEntry() { }
}

/// <summary>
/// Private keys stay encrypted in keys until a key method decrypts them, so a wrong password can
/// surface there as well as in Load.
/// </summary>
internal sealed class Pkcs12Store : PfxStore {
  private String keyAlgorithm = "";
  private AttributeList keys = new AttributeList();

  protected internal Pkcs12Store() :  base() {}

  /// <summary>
  /// The password, a copy made by StringUtil.q of the raw input and storeType are stored before
  /// parsing, because SaveStore later reuses ein, Y and G.
  /// </summary>
  public override void Load(int storeType, byte[] store, String password) {
    this.ein = password;
    this.Y = StringUtil.q(store);
    this.G = storeType;
    if (storeType == 2) {
      byte[] temp = CertificateHelper.mF(StringUtil.jc(store));
      // An empty or null result from CertificateHelper.mF, or an empty store in the other branch,
      // returns quietly and leaves the store with no entries.
      if (temp == null || temp.Length == 0) {
        return;
      }
      store = temp;
    }
    else {
      if (store.Length == 0)
        return;
    }
    if (!StringUtil.z(store)) {
      store = StringUtil.h(1, store);
    }
    try {
      this.ParsePfx(store);
    } catch (Http2Exception x) {
      // Every Http2Exception from parsing is rewrapped with one message, which does not tell a bad
      // format apart from a wrong password.
      throw new Http2Exception(x, "Cannot open certificate store: Invalid format or the specified password is not correct.");
    }
  }

  private void ParsePfx(byte[] data)  {
    CsA pfx = new CsA();
    pfx.V(data);

    Csk ss = new Csk();
    // If the outer content is not CIm, ss stays empty and no entries are loaded.
    if (pfx.ekz.t.k is CIm)
      ss.V(((CIm)pfx.ekz.t.k).G);

    for (int i = 0; i < ss.b(); i++) {
      CIF contentInfo = (CIF)ss.p(i);

      if (contentInfo.t.k is CIm) {
        ParseSafeContents(((CIm)contentInfo.t.k).G);
      }
      else if (contentInfo.t.k is Attribute2) {
        Attribute2 encrypted = (Attribute2)contentInfo.t.k;
        String algorithm = encrypted.Value.s.O.O;
        Cdj parameters = encrypted.Value.s.elc;
        // Encrypted sections go through the same password fallback as keys, and their plaintext is
        // then parsed like a plain section.
        byte[] decrypted = this.DecryptWithFallback(encrypted.Value.ele.G, algorithm, parameters);
        ParseSafeContents(decrypted);
      }
    }
  }

  private void ParseSafeContents(byte[] data)  {
    CsB bags = new CsB();
    bags.V(data);

    for (int i = 0; i < bags.b(); i++) {
      CsG bag = (CsG)bags.p(i);
      if (bag.v.k is CAm) {
        CAm bag_v = (CAm)bag.v.k;
        // Only certificate bags of the PKCS#9 x509Certificate type are kept. Other bag types and
        // other certificate types are skipped without an error.
        if (bag_v.M.O.Equals("1.2.840.113549.1.9.22.1")) {
          CII cert = new CII();
          cert.V(((CAQ)(bag_v.s.k)).G);

          CertificateEntry cl = new CertificateEntry();
          cl.LocalKeyId = GetAttribute(bag.elb.G, "1.2.840.113549.1.9.21");
          cl.FriendlyName = GetAttribute(bag.elb.G, "1.2.840.113549.1.9.20");
          cl.Certificate = cert;
          this.O.Add(cl);
        }
      }
      else if (bag.v.k is CAN) {
        // The key bag is stored as it is; GetKeyBytes, GetKeyType and CreateAsymmetricKey decrypt
        // it later.
        PrivateKeyEntry bagtemp = new PrivateKeyEntry();
        bagtemp.LocalKeyId = GetAttribute(bag.elb.G, "1.2.840.113549.1.9.21");
        bagtemp.FriendlyName = GetAttribute(bag.elb.G, "1.2.840.113549.1.9.20");
        bagtemp.PrivateKey = (CAN)bag.v.k;
        this.keys.Add(bagtemp);
      }
    }
  }

  /// <summary>
  /// Returns the first value of the first matching attribute whose value has the expected ASN.1
  /// tag: OCTET STRING (4) for localKeyId and BMPString (30) for friendlyName. A match with another
  /// tag makes the search go on, and "" is returned when nothing fits.
  /// </summary>
  private String GetAttribute(AttributeList attributes, String oid) {
    for (int i = 0; i < attributes.CountItems(); i++) {
      CAw attribute = (CAw)attributes.GetItem(i);
      if (attribute.r.O.Equals(oid)) {
        Cdj p = attribute.k.p(0);
        byte[] p_G = p.G;
        if (oid.Equals("1.2.840.113549.1.9.21") && p.Q == 4) {
          return StringUtil.e(p_G, 0, p_G.Length) + "";
        }
        else if (oid.Equals("1.2.840.113549.1.9.20") && p.Q == 30) {
          string temp = StringUtil.qn(p_G, "UTF-16BE");
          // Trailing NUL characters are trimmed, so a BMP value decoding to "AB\0" becomes "AB".
          while (temp.Length > 0 && temp[temp.Length - 1] == 0) {
            temp = temp.Substring(0, temp.Length - 1);
          }
          return temp;
        }
      }
    }
    return "";
  }

  /// <summary>
  /// Uses a case-sensitive substring test with no first-match guard, so the last matching entry is
  /// taken. A true StringUtil.W result for certBytes also replaces the choice.
  /// </summary>
  public override String GetAlias(String subject, byte[] certBytes) {
    CertificateEntry found = null;
    for (int i = 0; i < this.O.CountItems(); i++) {
      CertificateEntry entry = (CertificateEntry)this.O.GetItem(i);
      if (subject.Equals("*")) {
        found = entry;
      }
      else if (PfxStore.pO(entry.Certificate).IndexOf(subject) > -1) {
        found = entry;
      }
      if (StringUtil.W(certBytes, this.g(entry.Certificate))) {
        found = entry;
      }
    }

    String alias = PfxStore.pA(found.Certificate);

    return alias;
  }

  private byte[] DecryptWithFallback(byte[] data, String algorithm, Cdj parameters)  {
    byte[] result = this.Decrypt(data, algorithm, parameters);

    // The retry runs only when the password is "" or "\0" and Cdv.MI rejects the first result. It
    // then tries the other of those two values and keeps the retry only if Cdv.MI accepts it.
    if (!(!this.ein.Equals("") && !this.ein.Equals("\0")) && !Cdv.MI(result)) {
      String temp = this.ein;
      try {
        this.ein = this.ein.Equals("") ? "\0" : "";
        byte[] retry = this.Decrypt(data, algorithm, parameters);
        if (Cdv.MI(retry)) {
          result = retry;
        }
      }
      catch (Exception) {
      }
      finally {
        // Restores the original password in every case, because later key decryption reads ein
        // again.
        this.ein = temp;
      }
    }
    return result;
  }

  private byte[] Decrypt(byte[] data, String algorithm, Cdj parameters) {
    // PBES2 branch. Only the HMAC-SHA256 PRF is accepted, and the cipher OID must map to
    // AES-256-CBC, AES-128-CBC or DES-EDE3-CBC. Anything else throws 271 with the OID in the
    // message.
    if (algorithm.Equals("1.2.840.113549.1.5.13")) {
      Cdv temp = new Cdv(parameters.G);
      Cdv salt = temp.M(0).M(1);
      byte[] saltBytes = salt.qk();
      int iterations = salt.W();
      String hashAlgorithm = salt.p().qh();
      Cdv cipher = temp.M(1);
      String cipherName = cipher.qh();
      byte[] iv = cipher.qk();
      if (hashAlgorithm.Equals("1.2.840.113549.2.9")) {
        hashAlgorithm = "hmacsha256";
      }
      else {
        throw new Http2Exception(271, "Cannot open certificate store: The specified hash algorithm is not supported for PBES2, oid=" + hashAlgorithm);
      }
      if (cipherName.Equals("2.16.840.1.101.3.4.1.42")) {
        cipherName = "AES-256-CBC";
      }
      else if (cipherName.Equals("2.16.840.1.101.3.4.1.2")) {
        cipherName = "AES-128-CBC";
      }
      else if (cipherName.Equals("1.2.840.113549.3.7")) {
        cipherName = "DES-EDE3-CBC";
      }
      else {
        throw new Http2Exception(271, "Cannot open certificate store: The specified encryption algorithm is not supported for PBES2, oid=" + cipherName);
      }
      return CertificateHelper.F(data, this.ein, cipherName, saltBytes, false, hashAlgorithm, iterations, iv);
    }
    else {
      // Legacy PKCS#12 PBE branch. The key length in bits is chosen by OID, and an unlisted OID
      // leaves 0, which leads to the Constants.dql return below.
      int keyLength = 0;
      if (algorithm.Equals("1.2.840.113549.1.12.1.1")) {
        keyLength = 128;
      }
      else if (algorithm.Equals("1.2.840.113549.1.12.1.2")) {
        keyLength = 40;
      }
      else if (algorithm.Equals("1.2.840.113549.1.12.1.3")) {
        keyLength = 192;
      }
      else if (algorithm.Equals("1.2.840.113549.1.12.1.4")) {
        keyLength = 128;
      }
      else if (algorithm.Equals("1.2.840.113549.1.12.1.5")) {
        keyLength = 128;
      }
      else if (algorithm.Equals("1.2.840.113549.1.12.1.6")) {
        keyLength = 40;
      }

      byte[] v_R = parameters.u();
      CAy p12Param = new CAy();
      p12Param.V(v_R);
      Cmw pkcs12 = new Cmw();

      pkcs12.r(p12Param.O.G);
      pkcs12.l("SHA1");
      pkcs12.o(this.ein);
      try {
        // Key size is keyLength/8, so 192 gives 24 bytes and 40 gives 5. The IV request is always
        // 8 bytes.
        byte[] xKey = pkcs12.a(p12Param.v.R, keyLength / 8);
        byte[] iV = pkcs12.s(p12Param.v.R, 8);
        System.Security.Cryptography.ICryptoTransform xfrm = null;
        if (algorithm.Equals("1.2.840.113549.1.12.1.1") || algorithm.Equals("1.2.840.113549.1.12.1.2")) {
          // In FIPS mode the RC4 suites are refused. The exception is caught below and reported as
          // the wrong-password error 271.
          if (Constants.dqp) throw new System.Security.Cryptography.CryptographicException("Error decrypting. RC4 is not supported in FIPS compliance mode.");
          return Cso.l(data, xKey);
        }
        else if (algorithm.Equals("1.2.840.113549.1.12.1.3") || algorithm.Equals("1.2.840.113549.1.12.1.4")) {
          var svc = CryptoHelper.p("3des");
          CryptoHelper.a(svc, System.Security.Cryptography.PaddingMode.PKCS7);
          CryptoHelper.K(svc, System.Security.Cryptography.CipherMode.CBC);
          xfrm = svc.CreateDecryptor(xKey, iV);
          return xfrm.TransformFinalBlock(data, 0, data.Length);
        }
        else if (algorithm.Equals("1.2.840.113549.1.12.1.5") || algorithm.Equals("1.2.840.113549.1.12.1.6")) {
          var svc = CryptoHelper.p("rc2");
          CryptoHelper.a(svc, System.Security.Cryptography.PaddingMode.PKCS7);
          CryptoHelper.K(svc, System.Security.Cryptography.CipherMode.CBC);
          // RC2 needs its effective key size set explicitly, so the 40- and 128-bit variants
          // differ here as well as in key length.
          CryptoHelper.p(svc, keyLength);
          xfrm = svc.CreateDecryptor(xKey, iV);
          return xfrm.TransformFinalBlock(data, 0, data.Length);
        }
        else
          return Constants.dql;
      } catch (Exception x) {
        // Every failure here, including padding errors from a wrong password, is reported as 271
        // with the password message.
        throw new Http2Exception(x, 271, "Cannot open certificate store: The specified password is not correct.");
      }
    }
  }

  public override void SetContainerName(String name) {
    throw new Http2Exception(702, "Not implemented.");
  }

  /// <summary>
  /// Returns the first key with exactly equal LocalKeyId, or null.
  /// </summary>
  private PrivateKeyEntry FindKey(String localKeyId) {
    for (int i = 0; i < this.keys.CountItems(); i++) {
      PrivateKeyEntry entry = (PrivateKeyEntry)this.keys.GetItem(i);
      if (entry.LocalKeyId.Equals(localKeyId)) {
        return entry;
      }
    }
    return null;
  }

  public override String GetPrivateKeyPem(String localKeyId, String password) {
    PrivateKeyEntry entry = FindKey(localKeyId);
    if (entry == null) {
      throw new Http2Exception(289, "Unable to parse private key");
    }

    try {
      // base64 der
      byte[] der = this.GetKeyBytes(entry.PrivateKey);
      // keyAlgorithm is read only after GetKeyBytes has set it from this key, so the check must
      // follow that call.
      if (this.keyAlgorithm.Equals("1.2.840.113549.1.1.1")) {
        return StringUtil.jf(StringUtil.u(der, "RSA PRIVATE KEY"));
      }
      else if (this.keyAlgorithm.Equals("1.2.840.10040.4.1")) {
        return StringUtil.jf(StringUtil.u(der, "DSA PRIVATE KEY"));
      }
      else if (this.keyAlgorithm.Equals("1.2.840.10045.2.1") || this.keyAlgorithm.Equals("1.3.101.112") || this.keyAlgorithm.Equals("1.3.101.113")) {
        return StringUtil.jf(StringUtil.u(der, "PRIVATE KEY"));
      }
      else {
        // Unknown algorithms give "" rather than an exception.
        return "";
      }
    } catch (Exception) {
      throw new Http2Exception(289, "Unable to parse private key");
    }
  }

  /// <summary>
  /// Decrypts the bag, records the algorithm OID in keyAlgorithm and returns bytes chosen by OID:
  /// the inner key for RSA, EC, Ed25519 and Ed448, the full structure for DSA, and null otherwise.
  /// </summary>
  private byte[] GetKeyBytes(CAN key) {
    byte[] decrypted = null;
    if (key != null) {
      String ag_MA = key.r.O.O;
      Cdj ag_MB = key.r.elc;
      decrypted = this.DecryptWithFallback(key.o.G, ag_MA, ag_MB);
    }
    CAj ca = new CAj();
    ca.V(decrypted);
    this.keyAlgorithm = ca.o.O.O;
    // For RSA the inner key bytes are returned.
    if (this.keyAlgorithm.Equals("1.2.840.113549.1.1.1")) {
      return StringUtil.q(ca.s.G);
    }
    else if (this.keyAlgorithm.Equals("1.2.840.10040.4.1")) {
      return StringUtil.q(decrypted);
    }
    else if (this.keyAlgorithm.Equals("1.2.840.10045.2.1") || this.keyAlgorithm.Equals("1.3.101.112") || this.keyAlgorithm.Equals("1.3.101.113")) {
      return StringUtil.q(ca.s.G);
    }
    else
      return null;
  }

  public override bool HasKey(String localKeyId) {
    return this.FindKey(localKeyId) != null;
  }

  public override String GetKeyFriendlyName(String localKeyId) {
    PrivateKeyEntry entry = FindKey(localKeyId);
    return entry == null ? "" : entry.FriendlyName;
  }

  /// <summary>
  /// Looks only at the first key bag and decrypts it on each call. It returns 1 for RSA and 2 for
  /// DSA, and -1 for any other algorithm or when there are no keys.
  /// </summary>
  public override int GetKeyType() {
    if (this.keys.CountItems() > 0) {
      CAN key = ((PrivateKeyEntry)this.keys.GetItem(0)).PrivateKey;
      byte[] decrypted = null;
      String ag_MA = key.r.O.O;
      Cdj ag_MB = key.r.elc;
      decrypted = this.DecryptWithFallback(key.o.G, ag_MA, ag_MB);
      CAj ca = new CAj();
      ca.V(decrypted);
      this.keyAlgorithm = ca.o.O.O;
      if (this.keyAlgorithm.Equals("1.2.840.113549.1.1.1")) {
        return 1;
      }
      else if (this.keyAlgorithm.Equals("1.2.840.10040.4.1")) {
        return 2;
      }
    }
    return -1;
  }

  public override PrivateKeyInfo CreateAsymmetricKey(String localKeyId, String password) {
    PrivateKeyEntry entry = FindKey(localKeyId);
    if (entry == null) {
      throw new Http2Exception(289, "Unable to parse private key");
    }

    try {
      // base64 der
      byte[] der = null;
      if (entry.PrivateKey != null) {
        String ag_MA = entry.PrivateKey.r.O.O;
        Cdj ag_MB = entry.PrivateKey.r.elc;
        der = this.DecryptWithFallback(entry.PrivateKey.o.G, ag_MA, ag_MB);
      }
      CAj temp = new CAj();
      temp.V(der);
      this.keyAlgorithm = temp.o.O.O;
      // RSA: the eight CRT components of the inner RSAPrivateKey become ValueFormatter values with
      // the same first argument, 1, and are passed to the "RSA" provider.
      if (this.keyAlgorithm.Equals("1.2.840.113549.1.1.1")) {
        CQt param = null;
        RsaPrivateKey ckv = new RsaPrivateKey();
        ckv.V(temp.s.G);
        ValueFormatter bignum = new ValueFormatter(1, ckv.Modulus.G);
        ValueFormatter publicExp = new ValueFormatter(1, ckv.PublicExponent.G);
        ValueFormatter privateExp = new ValueFormatter(1, ckv.PrivateExponent.G);
        ValueFormatter p1 = new ValueFormatter(1, ckv.Prime1.G);
        ValueFormatter p2 = new ValueFormatter(1, ckv.Prime2.G);
        ValueFormatter ex1 = new ValueFormatter(1, ckv.Exponent1.G);
        ValueFormatter ex2 = new ValueFormatter(1, ckv.Exponent2.G);
        ValueFormatter coefficient = new ValueFormatter(1, ckv.Coefficient.G);
        param = new CQA(bignum, publicExp, privateExp, p1, p2, ex1, ex2, coefficient);
        CQd cipher = CQd.b("RSA");
        return cipher.BS(param);
      }
      else if (this.keyAlgorithm.Equals("1.2.840.10040.4.1")) {
        CQt param = null;
        SignerInfoHeader dsaParam = new SignerInfoHeader();
        // DSA: p, q and g come from the algorithm parameters through SignerInfoHeader's Digest,
        // DigestAlgorithm and Signature fields, and y from the inner key bytes.
        dsaParam.V(temp.o.elc.u());
        BigIntegerValue yValue = new BigIntegerValue();
        yValue.V(temp.s.G);
        ValueFormatter y = new ValueFormatter(1, yValue.G);
        ValueFormatter p = new ValueFormatter(1, dsaParam.Digest.G);
        ValueFormatter q = new ValueFormatter(1, dsaParam.DigestAlgorithm.G);
        ValueFormatter g = new ValueFormatter(1, dsaParam.Signature.G);
        param = new Chw(y, p, q, g);
        CQd cipher = CQd.b("DSA");
        return cipher.BS(param);
      }
      else if (this.keyAlgorithm.Equals("1.2.840.10045.2.1")) {
        CXr param = null;
        // EC, Ed25519 and Ed448 keys are built from the whole decrypted structure, not from the
        // inner key.
        param = new CXr(der, null);
        return param.F();
      }
      else if (this.keyAlgorithm.Equals("1.3.101.112") || this.keyAlgorithm.Equals("1.3.101.113")) {
        CXk param = null;
        param = new CXk(der, null);
        return param.F();
      }

      // Other algorithms return null; any exception becomes 289.
      return null;
    } catch (Exception) {
      throw new Http2Exception(289, "Unable to parse private key");
    }
  }

  /// <summary>
  /// For each certificate it passes PEM text, pO, ps, pL and a flag that is true when a key shares
  /// the entry's LocalKeyId.
  /// </summary>
  public override void ExportCertificates(CBe target) {
    for (int i = 0; i < this.O.CountItems(); i++) {
      CII bb = ((CertificateEntry)this.O.GetItem(i)).Certificate;
      target.r(StringUtil.u(this.g(bb), "CERTIFICATE"), PfxStore.pO(bb), ps(bb), pL(bb), HasKey(((CertificateEntry)this.O.GetItem(i)).LocalKeyId));
    }
  }

  /// <summary>
  /// Matching works as in GetAlias, but null is returned when nothing matches.
  /// </summary>
  public override CertificateObject FindCertificateObject(String subject, byte[] certBytes) {
    CertificateEntry found = null;
    for (int i = 0; i < this.O.CountItems(); i++) {
      CertificateEntry entry = (CertificateEntry)this.O.GetItem(i);
      if (subject.Equals("*")) {
        found = entry;
      }
      else if (PfxStore.pO(entry.Certificate).IndexOf(subject) > -1) {
        found = entry;
      }
      if (StringUtil.W(certBytes, this.g(entry.Certificate))) {
        found = entry;
      }
    }

    if (found == null) {
      return null;
    }

    return pE(found.Certificate);
  }

  public override void SaveStore(String storeName, int storeFormat, int firstValue, int secondValue, Certificate certificate, CertificateData certificateData, AttributeList extraItems, String unusedName, int flags,
      String firstText, String secondText) {
    try {
      // The new store is encoded with the password kept from Load.
      byte[] encoded = CertificateHelper.G(storeName, storeFormat, this.ein, firstValue, secondValue, certificate, certificateData, extraItems, flags, firstText, secondText);
      // When Load had storeType 2, the encoded bytes are written through a TempFileReader built
      // from the kept input Y. Otherwise Y itself is replaced by the encoded bytes.
      if (this.G == 2) {
        TempFileReader file = new TempFileReader(StringUtil.jc(this.Y));
        file.Hy(encoded);
        file.HI();
      }
      else {
        this.Y = StringUtil.q(encoded);
      }
    } catch (Exception xx) {
      // Any failure is rethrown as 291 with the message from Http2Exception.M.
      throw new Http2Exception(291, Http2Exception.M(xx));
    }
  }
}

/// <summary>
/// Holds a key bag that is still encrypted, with the attributes used to match it to a
/// CertificateEntry.
/// </summary>
internal sealed class PrivateKeyEntry {
  internal String LocalKeyId = "";
  internal String FriendlyName = "";
  internal CAN PrivateKey = null;

  public PrivateKeyEntry() { }
}
}
