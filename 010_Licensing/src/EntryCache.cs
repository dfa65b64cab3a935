/*
 * Keeps byte payloads with their digests in a Hashtable guarded by a lock and keyed by a string
 * computed from the payload. An entry is valid only while its payload is non-empty and fewer than
 * Lifetime milliseconds have passed since it was built. Find drops an expired hit and returns
 * null. Store calls Evict when the size check exceeds maxEntries. Channel wraps a Cipher engine
 * and keeps a mode, an enabled flag and a sequence counter beside it.
 */
using System;
using System.Collections;
using System.Data.Common;
using System.Transactions;
using System.Runtime;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Serialization;
namespace Licensing {
internal sealed class Channel {
public void SetEnabled(bool a) {
enabled=a;
}
public void ResetEngine(int a) {
// ResetEngine and AttachEngine both read enabled, so SetEnabled must be called first for the flag
// to reach the new engine.
Engine=Cipher.F(a,enabled);
}
public void AttachEngine(Cipher a) {
Engine=a.z(enabled);
}
public int GetMode() {
int a=mode;
return a;
}
public void SetMode(int a) {
mode=a;
}
public void Finish() {
finished=true;
sequence=0L;
}
public bool IsFinished() {
bool a=finished;
return a;
}
public long NextSequence() {
long a,c;
// Returns the value from before the increment, so on a new or finished channel the first call
// gives 0 and the next gives 1.
a=(c=sequence)+1L;
sequence = a;
return c;
}
public void Feed(byte[]a){
Engine.h(a);
}
public void SetKeys(byte[]a,byte[]c){
Engine.V(a,c);
}
public void Initialize(byte[]a){
Engine.b(a);
}
public byte[] GetOutput() {
byte[]a=Engine.p();
return a;
}
private bool finished=false;
private long sequence=0L;
public Cipher Engine;
private bool enabled=true;
private int mode=0;
}
internal sealed class CacheEntry {
public CacheEntry(byte[]a,byte[]c) {
payload=a;
digest=c;
created=ArrayUtilities.GetCurrentMillis();
}
public byte[] GetPayload() {
byte[]a=payload;
return a;
}
public byte[] GetDigest(){
byte[]a=digest;
return a;
}
public void SetKey(string a) {
key=a;
}
public bool MatchesKey(string a) {
bool c;
c=a==null?false:a.Equals(key);
return c;
}
public string GetKey() {
string a;
a=ComputeKey(payload);
return a;
}
public bool IsValid(){
bool a;
// With the default Lifetime of 36,000,000 ms (ten hours), an entry created at time t is valid
// until just before t plus 36,000,000.
a=payload==null || payload.Length==0?false:ArrayUtilities.GetCurrentMillis()<created + Lifetime;
return a;
}
public bool IsOlderThan(CacheEntry a) {
bool c;
// A null argument counts as newer, so the first non-null entry Evict sees becomes its oldest
// candidate.
c=a==null?true:created<a.created;
return c;
}
public static string ComputeKey(byte[]a){
string c=StringUtil.jm(Hasher.u(a,true));
return c;
}
public bool MatchesPayload(byte[]a) {
bool e;
// Both arrays must be non-null, and the loop stops at the first byte that differs.
if(a.Length !=payload.Length){
e=false;
}
else {
e=true;
int c;
for(c=0;c<a.Length;c++) {
if(a[c] != payload[c]) {
e=false;
break;
}
}
}
return e;
}
public static long Lifetime=36000000L;
private byte[] payload;
private byte[] digest;
private long created;
private string key;
}
internal sealed class EntryCache {
public void Store(CacheEntry a){
lock(syncRoot){
CacheOps.q(entries,a.GetKey(),a);
bool c;
c=CacheOps.e(entries)<=maxEntries;
if(!c) {
Evict();
}
}
}
public CacheEntry Find(byte[]a) {
string b;
CacheEntry c;
bool e;
lock(syncRoot){
b=CacheEntry.ComputeKey(a);
c=(CacheEntry)CacheOps.C(entries,b);
e=c != null;
if(e) {
e=!c.IsValid();
if(e) {
CacheOps.q(entries,b,null);
c=null;
}
}
}
return c;
}
private void Evict() {
CacheEntry a=null;
IEnumerator c=CacheOps.p(entries);
AttributeList f=new AttributeList();
int i;
bool m;
// Expired keys are collected during the walk, and the oldest entry is tracked whether it has
// expired or not; both are handled after the loop.
while(c.MoveNext()) {
string g=(string)c.Current;
CacheEntry h=(CacheEntry)CacheOps.C(entries,g);
m=h!=null;
if(m) {
m=!h.IsValid();
if(m) {
f.Add(g);
}
m=h.IsOlderThan(a);
if(m) {
a = h;
}
}
}
m=a!=null;
if(m) {
CacheOps.q(entries,a.GetKey(),null);
}
for(i=0;i<f.CountItems();i++) {
CacheOps.q(entries,(string)f.GetItem(i),null);
}
}
private System.Collections.Hashtable entries=new System.Collections.Hashtable();
private object syncRoot=new object();
private int maxEntries=200;
}
internal sealed class ItemBuffer {
public void Clear() {
items.Clear();
}
private AttributeList items=new AttributeList();
}
}
