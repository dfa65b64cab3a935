/*
 * Encodes and decodes a set of nested tagged byte structures, and adds small helpers for time,
 * files and string tokenizing. Each structure's Bw (Encode in TbsCertificate) writes its fields in
 * a fixed order into a fresh Cdv, passes its Q to Y, and appends qA's bytes to the caller's
 * output. IU (Decode in TbsCertificate) reads the same fields in the same order: each IL returns
 * the next offset, reading stops at the first required field whose P is false, and r is applied
 * last. An optional field is settled once per instance by comparing l at the current offset with
 * an expected constant and calling W, and a checked flag then keeps that decision for later calls.
 */
using System;
using System.Collections;
using System.IO;

namespace Licensing {
    /// <summary>
    /// Fields are written and read in this order: Version, SerialNumber, SignatureAlgorithm, the
    /// two optional unique ids, then Extensions.
    /// </summary>
    internal sealed class TbsCertificate : Cdj {
        internal CAr Version = new CAr();

        internal CIG SerialNumber = new CIG();

        internal CIF SignatureAlgorithm = new CIF();

        internal CIk IssuerUniqueId = new CIk();

        internal CdC SubjectUniqueId = new CdC();

        internal Ckw Extensions = new Ckw();

        /// <summary>
        /// Set once CheckIssuerUniqueIdTag has run, so the presence decision for IssuerUniqueId is
        /// made only on the first Decode of this instance that reaches it.
        /// </summary>
        private bool issuerIdChecked = false;

        private bool subjectIdChecked = false;

        /// <summary>
        /// Both constructors set Q to 48 and IssuerUniqueId.Q to 160, and start SubjectUniqueId
        /// with W(false).
        /// </summary>
        public TbsCertificate() {
            Q = 16 + 32;
            IssuerUniqueId.Q = 32 + 128;
            SubjectUniqueId.W(false);
        }

        /// <summary>
        /// Same setup as the parameterless constructor, except that SignatureAlgorithm is first
        /// rebuilt from signer.
        /// </summary>
        public TbsCertificate(Csh signer) {
            SignatureAlgorithm = new CIF(signer);
            Q = 16 + 32;
            IssuerUniqueId.Q = 32 + 128;
            SubjectUniqueId.W(false);
        }

        /// <summary>
        /// Fields go into a private buffer first so the whole content can be passed to Y with Q
        /// before its bytes are appended; if any field throws, output is left untouched because
        /// output.b is the last step.
        /// </summary>
        public override void Encode(Cdv output) {
            Cdv buffer = new Cdv();

            // Version.R is forced to 1 on every encode, overwriting whatever a caller or an
            // earlier Decode left there.
            Version.R=1;

            Version.Bw(buffer);

            SerialNumber.Bw(buffer);

            SignatureAlgorithm.Bw(buffer);

            // Each unique id is written only when its r() reports it, and d gets 160 for the
            // issuer and 161 for the subject just before the write; these match the values the
            // Check methods expect.
            if(IssuerUniqueId.r()) {
                IssuerUniqueId.d(128 + 32);

                IssuerUniqueId.Bw(buffer);
            }

            if(SubjectUniqueId.r()) {
                SubjectUniqueId.d(128+33);

                SubjectUniqueId.Bw(buffer);
            }

            Extensions.Bw(buffer);

            buffer.Y(Q);

            output.b(buffer.qA());
        }

        /// <summary>
        /// Returns the offset where reading stopped. After a required field whose P is false, that
        /// field's returned offset comes back unchanged and the later fields stay unread.
        /// </summary>
        protected internal override int Decode(byte[] data,
                                       int offset) {
            offset = Version.IL(data, offset);

            if (!Version.P) {
                return offset;
            }

            offset = SerialNumber.IL(data, offset);

            if (!SerialNumber.P) {
                return offset;
            }

            offset = SignatureAlgorithm.IL(data, offset);

            if (!SignatureAlgorithm.P) {
                return offset;
            }

            // If the data ends right after SignatureAlgorithm, Decode returns before Extensions
            // and the flag stays false, so a later call can still make the check.
            if (!issuerIdChecked) {
                if (offset < data.Length) {
                    CheckIssuerUniqueIdTag(data, offset);
                } else {
                    return offset;
                } /* End if */
            } /* End if */

            // The field is read only when CheckIssuerUniqueIdTag, now or on an earlier call, chose
            // W(true); otherwise offset is left for the next field.
            if (IssuerUniqueId.r()) {
                offset = IssuerUniqueId.IL(data, offset);

            } /* End if */

            if (!subjectIdChecked) {
                if (offset < data.Length) {
                    CheckSubjectUniqueIdTag(data, offset);
                } else {
                    return offset;
                } /* End if */
            } /* End if */

            if (SubjectUniqueId.r()) {
                offset = SubjectUniqueId.IL(data, offset);
            }

            // Extensions is required; a failure here ends decoding before r.
            offset = Extensions.IL(data, offset);

            if (!Extensions.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }

        /// <summary>
        /// Compares l at offset with 160 (128 + 32), the same value Encode passes to
        /// IssuerUniqueId.d. A match gives W(true) and anything else gives W(false).
        /// </summary>
        private void CheckIssuerUniqueIdTag(byte[] data, int offset) {
            if (l(data, offset) == 128 + 32) {
                IssuerUniqueId.W(true);
            } else {
                IssuerUniqueId.W(false);
            } /* End if */

            issuerIdChecked = true;
        }

        /// <summary>
        /// Same as the issuer check, but it expects 161 (128 + 33).
        /// </summary>
        private void CheckSubjectUniqueIdTag(byte[] data, int offset) {
            if (l(data, offset) == 128 + 33) {
                SubjectUniqueId.W(true);
            } else {
                SubjectUniqueId.W(false);
            } /* End if */

            subjectIdChecked = true;
        }
    }

    internal sealed class NullParameters : Cdh {
        public NullParameters() {
        }
    }

    /// <summary>
    /// Algorithm and then Parameters, both required on decode; Q is 48.
    /// </summary>
    internal sealed class AlgorithmIdentifier : Cdj {
        internal CIB Algorithm = new CIB();

        internal NullParameters Parameters = new NullParameters();

        public AlgorithmIdentifier() {
            Q = 16 + 32;
        }
        /// <summary>
        /// Same buffer-then-Y pattern as TbsCertificate.Encode, with Algorithm written before
        /// Parameters.
        /// </summary>
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            Algorithm.Bw(buffer);

            Parameters.Bw(buffer);
            buffer.Y(Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Algorithm.IL(data, offset);

            if (!Algorithm.P) {
                return offset;
            }

            offset = Parameters.IL(data, offset);

            if (!Parameters.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    internal sealed class NullValue : CAI {
        public NullValue() {
        }
    }

    /// <summary>
    /// Version, Parameters and Signature, all required, in that order.
    /// </summary>
    internal sealed class SignatureInfo : Cdj {
        internal CAr Version = new CAr();

        internal NullValue Parameters = new NullValue();

        internal CIF Signature = new CIF();

        public SignatureInfo() {
            Q = 16 + 32;
        }

        /// <summary>
        /// Only Signature is rebuilt from signer; Version and Parameters keep their defaults.
        /// </summary>
        public SignatureInfo(Csh signer) {
            Q = 16 + 32;

            Signature = new CIF(signer);
        }

        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            Version.Bw(buffer);

            Parameters.Bw(buffer);

            Signature.Bw(buffer);
            buffer.Y(Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Version.IL(data, offset);

            if (!Version.P) {
                return offset;
            }

            offset = Parameters.IL(data, offset);

            if (!Parameters.P) {
                return offset;
            }

            offset = Signature.IL(data, offset);

            if (!Signature.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    /// <summary>
    /// Q is 4 (2 + 2). Decoding reads no content bytes: IU marks P true and moves offset forward by
    /// whatever dqb holds.
    /// </summary>
    internal sealed class EmptyOctetString : Cdj {
        public EmptyOctetString() {
            Q = 2 + 2;
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            P = true;

            offset = offset + dqb;

            return offset;
        }
    }

    /// <summary>
    /// Type and then Value, both required; Q is 48.
    /// </summary>
    internal sealed class Attribute2 : Cdj {
        internal CAr Type = new CAr();

        internal CIC Value = new CIC();

        public Attribute2() {
            Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            Type.Bw(buffer);

            Value.Bw(buffer);

            buffer.Y(Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Type.IL(data, offset);

            if (!Type.P) {
                return offset;
            }

            offset = Value.IL(data, offset);

            if (!Value.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    internal sealed class NullMarker : CAI {
        public NullMarker() {
        }
    }

    /// <summary>
    /// ExtnId, an optional Critical, then ExtnValue. The constructor passes 1 to Critical.d, the
    /// same value CheckCriticalTag expects from l.
    /// </summary>
    internal sealed class Extension : Cdj {
        internal CdF ExtnId = new CdF();

        internal Cdj Critical = new Cdj();

        internal Cdh ExtnValue = new Cdh();

        /// <summary>
        /// Keeps the first Critical presence decision for every later IU call on this instance.
        /// </summary>
        private bool criticalChecked = false;
        public Extension() {
            Q = 16 + 32;

            Critical.d(1);
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            ExtnId.Bw(buffer);

            // Critical is written only when r() reports it; ExtnId and ExtnValue are always
            // written.
            if(Critical.r()) {
                Critical.Bw(buffer);
            }

            ExtnValue.Bw(buffer);
            buffer.Y(this.Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = ExtnId.IL(data, offset);

            if (!ExtnId.P) {
                return offset;
            }

            // If data ends right after ExtnId, IU returns without reading ExtnValue and leaves
            // criticalChecked false.
            if (!criticalChecked) {
                if (offset < data.Length) {
                    CheckCriticalTag(data, offset);
                } else {
                    return offset;
                } /* End if */
            } /* End if */

            if (Critical.r()) {
                offset = Critical.IL(data, offset);
            }

            offset = ExtnValue.IL(data, offset);

            if (!ExtnValue.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
        /// <summary>
        /// A value of 1 from l at offset gives W(true); any other value gives W(false).
        /// </summary>
        private void CheckCriticalTag(byte[] data,
                          int offset) {
            if (l(data, offset) == 1) {
                Critical.W(true);
            } else {
                Critical.W(false);
            } /* End if */

            criticalChecked = true;
        }
    }

    /// <summary>
    /// Every element of G must be an Extension. The first one that is not aborts with
    /// Http2Exception code 222 (6 * 32 + 30), and bytes already buffered for earlier elements never
    /// reach output.
    /// </summary>
    internal sealed class Extensions : CdX {
        public Extensions() {
            Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            int index =  0;

            while(index < G.l())  {
                if(!(G.g(index) is Extension)) {
                    throw new Http2Exception(6 * 32 + 30, "Type validation error in Extensions.");
                }

                ((Extension)G.g(index)).Bw(buffer);
                index = index + 1;
            }
            buffer.Y(this.Q);

            output.b(buffer.qA());
        }
        /// <summary>
        /// Returns a new Extension on each call, so elements never share field state.
        /// </summary>
        protected internal override Cdj BQ() {
            Cdj element = new Extension();

            return element;
        }
    }

    /// <summary>
    /// Same loop as Extensions, but each element must be a GeneralName, and a failed check throws
    /// code 222.
    /// </summary>
    internal sealed class GeneralNames : CdX {
        public GeneralNames() {
            Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            int index = 0;

            while(index < G.l()) {
                if(!(G.g(index) is GeneralName)) {
                    throw new Http2Exception(6 * 32 + 30,
                                  "Type validation error in Extensions.");
                }

                ((GeneralName)G.g(index)).Bw(buffer);

                index = index + 1;
            }

            buffer.Y(Q);

            output.b(buffer.qA());
        }

        protected internal override Cdj BQ() {
            Cdj element = new GeneralName();

            return element;
        }
    }

    /// <summary>
    /// Holds one name as text in Value. TagNumber records the low four bits of Q, and those bits
    /// decide how Value is turned into bytes and back.
    /// </summary>
    internal sealed class GeneralName : Cdj {
        internal string Value="";

        internal int TagNumber = 0;

        /// <summary>
        /// With this default Q of 160, Bw computes TagNumber 0 and throws. Q must therefore carry
        /// low bits 1, 2, 6 or 7, set directly or by IL, before encoding.
        /// </summary>
        public GeneralName() {
            Q = 128 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            // Example: Q = 130 gives 130 & 15 = 2.
            TagNumber = (Q & 15);

            switch(TagNumber) {
                case (1):
                case (2):
                // Forms 1, 2 and 6 write the bytes StringUtil.jh returns for Value.
                case (6): buffer.o(StringUtil.jh(Value)); break;
                case (7):
                    string[] parts = StringUtil.s(Value, ".");

                    if(parts.Length != 4) {
                        throw new Http2Exception(Value + " not supported");
                    }

                    byte[] address = new byte[4];

                    address[0] = (byte)((int.Parse(parts[0])) & 0xff);
                    address[1] = (byte)((int.Parse(parts[1])) & 0xff);
                    address[2] = (byte)((int.Parse(parts[2])) & 0xff);
                    address[3] = (byte)((int.Parse(parts[3])) & 0xff);

                    buffer.o(address);
                break;
                // Any other form, including 0, is rejected with the Q value in the message.
                default: throw new Http2Exception("SubjectAltName:" + Q + " not supported.");
            }

            buffer.Y(Q);

            output.b(buffer.qA());
        }
        /// <summary>
        /// Returns offset unchanged when it is already at or past the end, and returns start when
        /// the chosen element fails, so a failed read consumes nothing.
        /// </summary>
        public override int IL(byte[] data, int offset) {
            if(offset >= data.Length) {
                return offset;
            }

            int start = offset;

            Cdj element = null;

            // Only the low four bits of the first byte choose the element type. Forms other than
            // 0, 1, 2, 6 and 7 are read as raw bytes.
            int tag = l(data, offset) & 15;
            TagNumber = tag;

            // Form 0 is read as OtherName; 1, 2 and 6 as Cde; 7 and every unlisted form as Cdh.
            switch(tag) {
                case 0: element = new OtherName(); break;
                case 1: element = new Cde(); break;
                case 2: element = new Cde(); break;
                case 6: element = new Cde(); break;
                case (7): element = new Cdh(); break;
                default: element = new Cdh(); break;
            }

            // Q is rebuilt from the decoded form with 128 set; form 7 gives 135, and Bw later
            // recovers 7 from 135 & 15.
            this.Q = tag | 128;

            // The element gets the value l gives at the start offset through d before its IL runs.
            element.d(l(data, offset));

            offset = element.IL(data, offset);

            if (!element.P) {
                return start;
            }

            // For an OtherName carrying the first identifier string that OtherName.IU handles,
            // Value is the text before the first zero byte. Bytes {0x61, 0x62, 0, 0x63} give end =
            // 2, so only two bytes go to StringUtil.a; with no zero byte, end is the full length.
            if (tag == 0 && ((OtherName)element).TypeId.O.Equals("1.3.6.1.4.1.311.20.2.3")) {
                byte[] name = ((OtherName)element).Value.k.G;

                int end = 0;

                for(end = 0; end < name.Length; end = end + 1) {
                    if(name[end] == 0)
                        break;
                }

                Value = StringUtil.a(name, 0, end);
            } else {
                if(tag == (7)) {
                    if(element.G.Length != 4) {
                        throw new Http2Exception(13 * 32 + 30, "Error decoding.");
                    }

                    Value = (element.G[0] & 0xff) + "." + (element.G[1] & 0xff) + "." + (element.G[2] & 0xff) + "." + (element.G[3] & 0xff);
                } else {
                    // Every remaining case, including form 0 with a different identifier, passes
                    // element.G to StringUtil.jf.
                    Value = StringUtil.jf(element.G);
                }
            }

            // x and dqb are taken from the element before this GeneralName's own r runs.
            x = element.x;
            dqb = element.dqb;

            offset = r(data, offset);

            return offset;
        }
    }

    /// <summary>
    /// TypeId and then Value, where Value is built with 160 and is decoded only for two specific
    /// identifier strings.
    /// </summary>
    internal sealed class OtherName : Cdj {
        internal CdF TypeId = new CdF();

        internal CIy Value = new CIy(128 + 32);

        public OtherName() {
            Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            TypeId.Bw(buffer);

            Value.Bw(buffer);
            buffer.Y(Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = TypeId.IL(data, offset);

            if (!TypeId.P) {
                return offset;
            }

            // The element passed to Value.M depends on the identifier: Cdt for the first string
            // and Cdh for the second. For any other identifier Value is not read, and decoding
            // goes straight to r.
            if (TypeId.O.Equals("1.3.6.1.4.1.311.20.2.3")) {
                offset = Value.M(data, offset, new Cdt());

                if (!Value.P) {
                    return offset;
                }
            } else if (TypeId.O.Equals("1.3.6.1.4.1.311.25.1")) {
                offset = Value.M(data, offset, new Cdh());

                if (!Value.P) {
                    return offset;
                }
            }

            offset = r(data, offset);

            return offset;
        }
    }

    internal sealed class RawValue : Cdh {
        public RawValue() {
        }
    }

    internal sealed class EmptyTag : CAI {
        public EmptyTag() {
        }
    }

    /// <summary>
    /// Nine required fields in fixed order, Version through Coefficient, followed by an optional
    /// OtherPrimeInfos list.
    /// </summary>
    internal sealed class RsaPrivateKey : Cdj {
        internal CAr Version = new CAr();

        internal Cdm Modulus = new Cdm();

        internal Cdm PublicExponent = new Cdm();

        internal Cdm PrivateExponent = new Cdm();

        internal Cdm Prime1 = new Cdm();

        internal Cdm Prime2 = new Cdm();

        internal Cdm Exponent1 = new Cdm();

        internal Cdm Exponent2 = new Cdm();

        internal Cdm Coefficient = new Cdm();

        internal OtherPrimeInfoList OtherPrimeInfos = new OtherPrimeInfoList();

        /// <summary>
        /// Keeps the first OtherPrimeInfos presence decision for later IU calls on this instance.
        /// </summary>
        private bool otherPrimeInfosChecked = false;

        public RsaPrivateKey() {
            Q = (byte)(16 + 32);
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            Version.Bw(buffer);

            Modulus.Bw(buffer);

            PublicExponent.Bw(buffer);

            PrivateExponent.Bw(buffer);

            Prime1.Bw(buffer);

            Prime2.Bw(buffer);

            Exponent1.Bw(buffer);

            Exponent2.Bw(buffer);

            Coefficient.Bw(buffer);

            // OtherPrimeInfos is written only when r() reports it, and it gets d(160) first.
            if(OtherPrimeInfos.r()) {
                OtherPrimeInfos.d(128 + 32);

                OtherPrimeInfos.Bw(buffer);
            }

            buffer.Y(Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Version.IL(data, offset);

            if (!Version.P) {
                return offset;
            }

            offset = Modulus.IL(data, offset);

            if (!Modulus.P) {
                return offset;
            }

            offset = PublicExponent.IL(data, offset);

            if (!PublicExponent.P) {
                return offset;
            }

            offset = PrivateExponent.IL(data, offset);

            if (!PrivateExponent.P) {
                return offset;
            }

            offset = Prime1.IL(data, offset);

            if (!Prime1.P) {
                return offset;
            }

            offset = Prime2.IL(data, offset);

            if (!Prime2.P) {
                return offset;
            }

            offset = Exponent1.IL(data, offset);

            if (!Exponent1.P) {
                return offset;
            }

            offset = Exponent2.IL(data, offset);

            if (!Exponent2.P) {
                return offset;
            }

            offset = Coefficient.IL(data, offset);

            if (!Coefficient.P) {
                return offset;
            }

            // Unlike TbsCertificate, running out of data here still ends through r rather than
            // returning the bare offset, since OtherPrimeInfos is the last field.
            if (!otherPrimeInfosChecked) {
                if (offset < data.Length) {
                    CheckOtherPrimeInfosTag(data, offset);
                } else {
                    return r(data, offset);
                } /* End if */
            } /* End if */

            if (OtherPrimeInfos.r()) {
                offset = OtherPrimeInfos.IL(data, offset);
            }

            offset = r(data, offset);

            return offset;
        }

        /// <summary>
        /// Only a value of 48 changes anything, setting W(true); any other value leaves
        /// OtherPrimeInfos as it was. The flag is set either way.
        /// </summary>
        private void CheckOtherPrimeInfosTag(byte[] data, int offset) {
            if(l(data, offset) == 48) {
                OtherPrimeInfos.W(true);
            }

            otherPrimeInfosChecked = true;
        }
    }

    /// <summary>
    /// Rejects any element that is not an OtherPrimeInfo with code 222 before calling Bw on it.
    /// </summary>
    internal sealed class OtherPrimeInfoList : CdX {
        public OtherPrimeInfoList() {
            Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            int i = 0;

            while(i < G.l()) {
                if(!(G.g(i) is OtherPrimeInfo)) {
                    throw new Http2Exception(6 * 32 + 30, "Type validation error in OtherPrimeInfos.");
                }

                ((Csz)G.g(i)).Bw(buffer);

                i = i + 1;
            }

            buffer.Y(Q);

            output.b(buffer.qA());
        }
        protected internal override Cdj BQ() {
            Cdj element = new OtherPrimeInfo();

            return element;
        }
    }

    /// <summary>
    /// Prime, Exponent and CrtCoefficient, all required, in that order; Q is 48.
    /// </summary>
    internal sealed class OtherPrimeInfo : Cdj {
        internal Cdy Prime = new Cdy();

        internal Cdy Exponent = new Cdy();

        internal Cdy CrtCoefficient = new Cdy();

        public OtherPrimeInfo() {
            this.Q = (byte)(16 + 32);
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            Prime.Bw(buffer);

            Exponent.Bw(buffer);

            CrtCoefficient.Bw(buffer);

            buffer.Y(this.Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Prime.IL(data, offset);

            if (!Prime.P) {
                return offset;
            }

            offset = Exponent.IL(data, offset);

            if (!Exponent.P) {
                return offset;
            }

            offset = CrtCoefficient.IL(data, offset);

            if (!CrtCoefficient.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    internal sealed class BigIntegerValue : Cdm {
        public BigIntegerValue() {
        }
    }

    /// <summary>
    /// Modulus and then Exponent, both required; Q is 48.
    /// </summary>
    internal sealed class RsaPublicKey : Cdj {
        internal Cdm Modulus = new Cdm();

        internal Cdm Exponent = new Cdm();

        public RsaPublicKey() {
            Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            Modulus.Bw(buffer);

            Exponent.Bw(buffer);

            buffer.Y(this.Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Modulus.IL(data, offset);

            if (!Modulus.P) {
                return offset;
            }

            offset = Exponent.IL(data, offset);

            if (!Exponent.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    /// <summary>
    /// Digest, DigestAlgorithm and Signature, all required, in that order.
    /// </summary>
    internal sealed class SignerInfoHeader : Cdj {
        internal Cdm Digest = new Cdm();

        internal Cdm DigestAlgorithm = new Cdm();

        internal Cdm Signature = new Cdm();

        public SignerInfoHeader() {
            this.Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            Digest.Bw(buffer);

            DigestAlgorithm.Bw(buffer);

            Signature.Bw(buffer);

            buffer.Y(this.Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Digest.IL(data, offset);

            if (!Digest.P) {
                return offset;
            }

            offset = DigestAlgorithm.IL(data, offset);

            if (!DigestAlgorithm.P) {
                return offset;
            }

            offset = Signature.IL(data, offset);

            if (!Signature.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    /// <summary>
    /// Overrides only Bw and builds its bytes with explicit Cdv calls instead of field objects. Key
    /// must be assigned before Bw, since every step reads it.
    /// </summary>
    internal sealed class RsaKeyEncoder : Cdj {
        internal SshPublicKeyData Key;

        public RsaKeyEncoder() {
            Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            // algorithm: after qI, holds CNm.P followed by the value CNm.J gives for Key.j.
            Cdv algorithm = new Cdv();

            algorithm.qI();
            algorithm.q(CNm.P);
            algorithm.q(CNm.J(Key.j));

            Cdv content = new Cdv();

            // content: after qI, gets r(1) and then Key.h written with 4.
            content.qI();
            content.r(1);
            content.q(Key.h, 4);

            // The extra block is added only when Key.o and Key.C are both non-null and non-empty.
            // It wraps Key.i(false) written with 3 under 161 (128 + 33), is closed by qm, and is
            // merged into content through MM.
            if (Key.o != null && Key.C != null && Key.o.Length > 0 && Key.C.Length > 0) {
                byte[] publicKey = Key.i(false);

                Cdv tagged = new Cdv();

                tagged.Ms(128 + 33);
                tagged.g(publicKey, 3);
                tagged.qm();

                content.MM(tagged);
            }

            // sequence: after qI, gets r(0), the algorithm bytes, then content's qg bytes written
            // with 4. Only this outer block reaches output.
            Cdv sequence = new Cdv();

            sequence.qI();
            sequence.r(0);
            sequence.b(algorithm.qA());
            sequence.q(content.qg(), 4);

            output.b(sequence.qA());
        }
    }

    /// <summary>
    /// First and then Second, both required; Q is 48.
    /// </summary>
    internal sealed class PairOfIntegers : Cdj {
        internal Cdm First = new Cdm();

        internal Cdm Second = new Cdm();

        public PairOfIntegers() {
            this.Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            this.First.Bw(buffer);

            Second.Bw(buffer);

            buffer.Y(this.Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = this.First.IL(data, offset);

            if (!this.First.P) {
                return offset;
            }

            offset = Second.IL(data, offset);

            if (!Second.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    /// <summary>
    /// Written with explicit Cdv calls. The flag is 1 only when Data is non-null and non-empty, and
    /// that same test decides whether Data is appended with 129 (128 + 1).
    /// </summary>
    internal sealed class SafeBag : Cdj {
        internal string Alias;

        internal byte[] Salt;

        internal byte[] Data;

        public SafeBag() {
            Q = 16 + 32;
        }
        public override void Bw(Cdv output) {
            bool hasData = Data != null && Data.Length > 0;
            int flag = hasData ? 1 : 0;

            Cdv buffer = new Cdv();

            // The call order is qj, r(flag), qj, Alias, qx, qu, Salt with 4, qV, the optional
            // Data, then a final qx. Reordering these changes the bytes.
            buffer.qj();
            buffer.r(flag);
            buffer.qj();
            buffer.q(Alias);
            buffer.qx();
            buffer.qu();
            buffer.q(Salt, 4);
            buffer.qV();

            if (hasData) {
                buffer.q(Data, 128 + 1);
            }

            buffer.qx();

            output.b(buffer.qA());
        }
    }

    /// <summary>
    /// Algorithm (SubjectPublicKeyEntry), Null (CAI) and PrivateKey (KeyUsageExtension), all
    /// required, in that order.
    /// </summary>
    internal sealed class Pkcs8Info : Cdj {
        internal SubjectPublicKeyEntry Algorithm = new SubjectPublicKeyEntry();

        internal CAI Null = new CAI();

        internal KeyUsageExtension PrivateKey = new KeyUsageExtension();

        public Pkcs8Info() {
            Q = 16 + 32;
        }

        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            Algorithm.Bw(buffer);

            Null.Bw(buffer);

            PrivateKey.Bw(buffer);

            buffer.Y(Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Algorithm.IL(data, offset);

            if (!Algorithm.P) {
                return offset;
            }

            offset = Null.IL(data, offset);

            if (!Null.P) {
                return offset;
            }

            offset = PrivateKey.IL(data, offset);

            if (!PrivateKey.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    /// <summary>
    /// Version, Oid, Parameters and Key, all required. The constructor gives Key a Q of 160.
    /// </summary>
    internal sealed class SubjectPublicKeyEntry : Cdj {
        internal CAr Version = new CAr();

        internal CAv Oid = new CAv();

        internal CId Parameters = new CId();

        internal CAX Key = new CAX();

        public SubjectPublicKeyEntry() {
            this.Q = (byte)(16 + 32);
            Key.Q = 32 + 128;
        }
        public override void Bw(Cdv output) {
            Cdv buffer = new Cdv();

            this.Version.Bw(buffer);

            this.Oid.Bw(buffer);

            Parameters.Bw(buffer);

            Key.Bw(buffer);

            buffer.Y(this.Q);

            output.b(buffer.qA());
        }
        protected internal override int IU(byte[] data,
                                       int offset) {
            offset = Version.IL(data, offset);

            if (!Version.P) {
                return offset;
            }

            offset = Oid.IL(data, offset);

            if (!Oid.P) {
                return offset;
            }

            offset = Parameters.IL(data, offset);

            if (!Parameters.P) {
                return offset;
            }

            offset = Key.IL(data, offset);

            if (!Key.P) {
                return offset;
            }

            offset = r(data, offset);

            return offset;
        }
    }

    internal sealed class ArrayUtilities {
        /// <summary>
        /// Subtracts a fixed tick offset from DateTime.UtcNow.Ticks and divides by
        /// TicksPerMillisecond (10,000), truncating any partial millisecond.
        /// </summary>
        internal static long GetCurrentMillis() {
            long millis = (System.DateTime.UtcNow.Ticks - 621355968000000000L) /
                     TimeSpan.TicksPerMillisecond;

            return millis;
        }

        internal static void CopyBytes(System.Array source,
                              int sourceIndex,
                              System.Array destination,
                              int destinationIndex,
                              int length) {
            // A zero or negative length returns before Array.Copy, so it neither copies nor
            // throws. Positive lengths still get Array.Copy's own bounds and type checks.
            if (length <= 0) {
                return;
            }

            System.Array.Copy(source, sourceIndex, destination, destinationIndex, length);
        }

        public ArrayUtilities() {
        }
    }

    internal sealed class UnixTime {
        private static long epochMillis;

        /// <summary>
        /// Runs once: stores the milliseconds between DateTime's minimum value and the Unix epoch,
        /// and every converted time subtracts this.
        /// </summary>
        static UnixTime() {
            System.DateTime epoch = new System.DateTime(1970, 1, 1);
            System.DateTime origin = new System.DateTime(1, 1, 1);

            epochMillis = (epoch - origin).Ticks / TimeSpan.TicksPerMillisecond;
        }

        /// <summary>
        /// ticks is wrapped in a DateTime of unspecified kind, which ToUniversalTime treats as
        /// local time. The input must therefore be local ticks, such as
        /// FileInfo.LastWriteTime.Ticks, or the result is shifted by the local offset.
        /// </summary>
        public static long ToUnixMilliseconds(long ticks) {
            long millis;

            System.DateTime time = new System.DateTime(ticks);

            time = time.ToUniversalTime();

            millis = time.Ticks / TimeSpan.TicksPerMillisecond - epochMillis;

            return millis;
        }

        public UnixTime() {
        }
    }

    /// <summary>
    /// Wraps a path and a FileInfo. file is null when the name is empty or FileInfo rejects it, and
    /// several members then return an empty name, false or 0 instead of throwing.
    /// </summary>
    internal sealed class TempFile {
        private FileInfo file;

        private string path;

        /// <summary>
        /// Created once in the constructor, and GetFullPath throws this same object each time file
        /// is null.
        /// </summary>
        private FileNotFoundException notFound = null;

        internal TempFile(string name) {
            this.path = name;

            // name must not be null, because Equals is called on it before any other check.
            if (name.Equals("")) {
                this.file = null;
            } else {
                try {
                    this.file = new FileInfo(name);
                } catch (Exception) {
                    this.file = null;
                }
            }

            notFound = new FileNotFoundException("File " + name + " not found.");
        }

        internal string GetName() {
            if (this.file == null) {
                return "";
            }

            return this.file.Name;
        }

        internal bool Exists() {
            if (this.file == null) {
                return false;
            }

            // FileInfo.Exists is false for a directory, so IsDirectory is checked as well.
            return this.file.Exists || IsDirectory();
        }

        /// <summary>
        /// Directories go through Directory.Delete, which is not recursive and throws on a
        /// non-empty directory. That failure, like any other including a null file, gives false.
        /// </summary>
        internal bool Delete() {
            bool deleted;

            try {
                if (IsDirectory()) {
                    Directory.Delete(this.file.FullName);
                } else {
                    this.file.Delete();
                }

                deleted = true;
            } catch (Exception) {
                deleted = false;
            }

            return deleted;
        }

        /// <summary>
        /// Any exception, such as a missing file or a directory path, gives 0.
        /// </summary>
        internal long Length() {
            try {
                return this.file.Length;
            } catch (Exception) {
                return 0;
            }
        }

        /// <summary>
        /// Passes the local last-write ticks to UnixTime, which expects local ticks.
        /// </summary>
        internal long LastWriteMillis() {
            long millis = UnixTime.ToUnixMilliseconds(this.file.LastWriteTime.Ticks);

            return millis;
        }

        /// <summary>
        /// With no directory, Path.GetTempFileName creates an empty file on disk and returns its
        /// name. With a directory, only a random name is combined with it and nothing is created.
        /// </summary>
        internal static TempFile CreateTemp(string directory) {
            string name = null;

            if (string.IsNullOrEmpty(directory))
                name = Path.GetTempFileName();
            else
                name = Path.Combine(directory, Path.GetRandomFileName());

            TempFile temp = new TempFile(name);
            return temp;
        }

        /// <summary>
        /// Throws the stored notFound exception when file is null, whereas GetPath falls back to
        /// the original name.
        /// </summary>
        internal string GetFullPath()
         {
             if (this.file == null) {
                 throw notFound;
             }

             string fullName = this.file.FullName;
             return fullName;
        }

        internal string GetPath() {
            if (this.file != null) {
                return this.file.FullName;
            } else {
                return this.path;
            }
        }

        internal bool IsDirectory() {
            if (this.file == null) {
                return false;
            }

            return Directory.Exists(this.file.FullName);
        }

        internal bool CreateDirectory() {
            bool created = EnsureDirectory(false);

            return created;
        }

        /// <summary>
        /// Creates the path itself when createFullPath is true or the name has no extension, and
        /// otherwise creates its parent. For "logs/out.txt" with false only "logs" is created,
        /// while "logs/archive" creates "logs/archive"; any failure, including a null file, gives
        /// false.
        /// </summary>
        internal bool EnsureDirectory(bool createFullPath) {
            try {
                if (createFullPath
                    || !Path.HasExtension(this.file.FullName)) {
                    Directory.CreateDirectory(Path.GetFullPath(this.file.FullName));
                } else {
                    Directory.CreateDirectory(Path.GetDirectoryName(this.file.FullName));
                }
            } catch (Exception) {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Opens a FileStream directly. Exceptions from the constructor propagate, and the caller
        /// owns the returned stream.
        /// </summary>
        internal static Stream OpenStream(string name,
                               FileMode mode,
                               FileAccess access,
                               FileShare share) {
            Stream stream = new FileStream(name, mode, access, share);

            return stream;
        }
    }

    internal sealed class NoMoreElementsException : Exception {
        internal NoMoreElementsException() : base("No more elements.") {

        }
    }

    internal class ArrayEnumerator {
        private int index;

        private ArrayList items;

        internal ArrayEnumerator() {
            index = 0;
            items = null;
        }

        public virtual Object NextElement() {
            if (items != null && index <= items.Count) {
                return items[(index++)];
            }

            throw new NoMoreElementsException();
        }
        public virtual bool IsExhausted() {
            if (items != null && index < items.Count) {
                return true;
            } else {
                return false;
            }
        }
    }

    /// <summary>
    /// Splits text into tokens separated by any character of delimiters. HasMoreTokens caches the
    /// start of the next token in nextPosition so that NextToken can reuse it.
    /// </summary>
    internal sealed class StringTokenizer : ArrayEnumerator {
        private int position;

        private int nextPosition;

        private int length;

        private string text;

        private string delimiters;

        private bool returnDelimiters;

        private bool delimitersChanged;

        /// <summary>
        /// Highest delimiter char. A character above it cannot be a delimiter, so the IndexOf
        /// search is skipped for it.
        /// </summary>
        private char maxDelimiter;

        private void SetMaxDelimiter() {
            if (delimiters == null) {
                maxDelimiter = '\0';
            } else {
                char max = '\0';

                for (int i = 0; i < delimiters.Length; i++) {
                    char current = delimiters[i];

                    if (max < current) {
                        max = current;
                    }
                }

                maxDelimiter = max;
            }
        }

        internal StringTokenizer(string source,
                   string delims,
                   bool returnDelims) {
            position = 0;
            nextPosition = -1;
            delimitersChanged = false;

            // A null source is treated as empty, and HasMoreTokens then returns false.
            if (source == null) {
                source = "";
            }

            text = source;
            length = source.Length;
            delimiters = delims;
            returnDelimiters = returnDelims;
            SetMaxDelimiter();
        }

        internal StringTokenizer(string source,
                   string delims) : this(source, delims, false)
        { }

        /// <summary>
        /// The default delimiters are space, tab, newline, carriage return and form feed.
        /// </summary>
        internal StringTokenizer(string source) : this(source, " \t\n\r\f", false)
        { }

        /// <summary>
        /// Returns the first index at or after start that is not a delimiter, or length if none.
        /// With returnDelimiters set the loop never runs, so start comes back unchanged and
        /// delimiters become tokens. A null delimiters string throws NullReferenceException.
        /// </summary>
        private int SkipDelimiters(int start) {
            if (delimiters == null ) {
                throw new System.NullReferenceException();
            }

            int index = start;

            for (; (!returnDelimiters && index < length); index++) {
                char c = text[index];

                if ((c > maxDelimiter || ((delimiters.IndexOf(c)) < 0))) {
                    break;
                }
            }

            return index;
        }

        /// <summary>
        /// Returns where the token starting at start ends: the first delimiter index, or length.
        /// When returnDelimiters is set and start is itself a delimiter, that one char is the
        /// token, so "a,b" with "," gives "a", ",", "b", and without the flag gives "a" and "b".
        /// </summary>
        private int ScanToken(int start) {
            int index = start;

            for (; index < length; index++) {
                char c = text[index];

                if ((c <= maxDelimiter && ((delimiters.IndexOf(c)) >= 0))) {
                    break;
                }
            }

            if (returnDelimiters && start == index) {
                char c = text[index];

                if (c <= maxDelimiter && ((delimiters.IndexOf(c)) >= 0)) {
                    index++;
                }
            }

            return index;
        }

        /// <summary>
        /// Not read-only: it stores the next token start in nextPosition, which NextToken uses
        /// instead of skipping again.
        /// </summary>
        internal bool HasMoreTokens() {
            nextPosition = SkipDelimiters(position);

            bool hasMore = nextPosition < length;

            return hasMore;
        }

        internal string NextToken() {
            // nextPosition is -1 unless HasMoreTokens ran since the last token. It is reset after
            // use so a stale value is never reused.
            position = ((nextPosition >= 0) && !delimitersChanged) ? nextPosition : SkipDelimiters(position);
            delimitersChanged = false;
            nextPosition = -1;

            // Past the last token a plain System.Exception is thrown, so HasMoreTokens should be
            // checked first.
            if (!(position < length)) {
                throw new System.Exception();
            }
            int start = position;
            position = ScanToken(position);

            string token = text.Substring(start, (position) - (start));

            return token;
        }

        /// <summary>
        /// Returns the HasMoreTokens result and updates nextPosition in the same way.
        /// </summary>
        public override bool IsExhausted() {
            bool hasMore = HasMoreTokens();

            return hasMore;
        }

        public override Object NextElement() {
            Object token = NextToken();

            return token;
        }
    }
}
