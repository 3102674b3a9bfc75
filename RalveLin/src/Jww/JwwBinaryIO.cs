/*
 * Implements both sides of the JWW tagged binary stream: little-endian primitives, escalating
 * counts and string lengths, and object tags that either start a new class and object or point
 * back to an earlier one by map id. Reader and writer each hand out ids from a counter starting at
 * 1, one per new class name and then one per new object, so ids match only when objects are read
 * in written order. After a new-object token, the reader's caller must read the body and call
 * RegisterObject before any back-reference to it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
namespace RalveLin.Jww
{
 /// <summary>
 /// One decoded object tag: null (all members empty), a back-reference (ReferencedObject set), or a
 /// new object (ClassName set and a fresh ObjectId whose body follows).
 /// </summary>
 internal readonly struct JwwObjectToken
 {
  internal JwwObjectToken(string className,uint objectId,object referencedObject){ClassName=className;ObjectId=objectId;ReferencedObject=referencedObject;}
  internal string ClassName{get;}
  internal uint ObjectId{get;}
  internal object ReferencedObject{get;}
  internal bool IsNull=>ClassName==null && ReferencedObject==null;
  internal bool IsReference=>ReferencedObject!=null;
 }
 // JWW files use MFC binary serialization. This reader handles the byte-level variable-length protocol.
 internal sealed class JwwBinaryReader:IDisposable
 {
  /// <summary>
  /// 0 is null, 0x7FFF escapes to a following 32-bit id, the 0x8000 bit marks a class reference and
  /// 0xFFFF introduces a new class name; in 32-bit ids the class bit is 0x8000_0000.
  /// </summary>
  private const ushort NullTag=0, BigObjectTag=0x7FFF, ClassTag=0x8000, NewClassTag=0xFFFF;private const uint BigClassTag=0x8000_0000;
  private static readonly Encoding ShiftJis;
  private readonly BinaryReader reader;
  private readonly Dictionary<uint,string> classes=new();private readonly Dictionary<uint,object> objects=new();private uint nextMapId=1;
  internal JwwBinaryReader(Stream stream,bool leaveOpen=false){reader=new BinaryReader(stream,Encoding.UTF8,leaveOpen);}
  static JwwBinaryReader(){Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);ShiftJis=Encoding.GetEncoding(932);}
  internal long Position=>reader.BaseStream.Position;internal long Length=>reader.BaseStream.Length;
  internal byte ReadByte()=>reader.ReadByte();internal ushort ReadUInt16()=>reader.ReadUInt16();internal short ReadInt16()=>reader.ReadInt16();
  internal uint ReadUInt32()=>reader.ReadUInt32();internal int ReadInt32()=>reader.ReadInt32();internal long ReadInt64()=>reader.ReadInt64();
  internal double ReadDouble()=>reader.ReadDouble();internal byte[] ReadBytes(int count)=>reader.ReadBytes(count);
  /// <summary>
  /// Prefix: one byte below 0xFF, else a ushort, else after 0xFFFF a uint, else after uint.MaxValue
  /// an int64. A ushort of 0xFFFE instead marks UTF-16 and is followed by a fresh prefix counting
  /// characters: FF FE FF 03 reads 3 characters as 6 bytes, while 05 reads 5 Shift-JIS bytes.
  /// </summary>
  internal string ReadMfcString()
  {
   int characterSize=1;byte shortTag=ReadByte();ulong length;
   if(shortTag<0xFF)length=shortTag;else
   {
    ushort extended=ReadUInt16();
    if(extended==0xFFFE){characterSize=2;shortTag=ReadByte();if(shortTag<0xFF)length=shortTag;else{extended=ReadUInt16();if(extended<0xFFFF)length=extended;else{uint l=ReadUInt32();length=l<uint.MaxValue?l:(ulong)ReadInt64();}}}
    else if(extended<0xFFFF)length=extended;else{uint l=ReadUInt32();length=l<uint.MaxValue?l:(ulong)ReadInt64();}
   }
   return ReadStringData(length,characterSize);
  }
  private string ReadStringData(ulong length,int characterSize)
  {
   if(length>int.MaxValue)throw new InvalidDataException("JWW string is too large.");
   // The checked multiply throws when a UTF-16 length above int.MaxValue / 2 would double past int
   // range.
   int byteCount=checked((int)length*characterSize);byte[] data=ReadBytes(byteCount);
   if(data.Length!=byteCount)throw new EndOfStreamException();
   return characterSize==2?Encoding.Unicode.GetString(data):ShiftJis.GetString(data);
  }
  internal ulong ReadCount()
  {
   ushort tag=ReadUInt16();if(tag!=0xFFFF)return tag;
   uint extended=ReadUInt32();if(extended!=uint.MaxValue)return extended;
   return (ulong)ReadInt64();
  }
  internal JwwObjectToken ReadObjectToken()
  {
   ushort tag=ReadUInt16();uint value;
   // A short tag is widened so the class bit sits where a 32-bit id keeps it: 0x8003 becomes
   // 0x8000_0003 (class 3), 0x0005 stays object 5.
   if(tag==BigObjectTag)value=ReadUInt32();else value=((uint)(tag&ClassTag)<<16)|(uint)(tag&0x7FFF);
   string className;
   if((value&BigClassTag)==0)
   {
    if(value==0)return new JwwObjectToken(null,0,null);
    if(!objects.TryGetValue(value,out object existing))throw new InvalidDataException($"JWW object PID {value} has not been defined.");
    return new JwwObjectToken(null,value,existing);
   }
   if(tag==NewClassTag)
   {
    // The ushort after the tag is the schema and is skipped; the ASCII name follows with a ushort
    // byte count and takes the next map id.
    ReadUInt16();ushort nameLength=ReadUInt16();byte[] nameData=ReadBytes(nameLength);if(nameData.Length!=nameLength)throw new EndOfStreamException();
    className=Encoding.ASCII.GetString(nameData);classes[nextMapId++]=className;
   }
   else {uint classId=value&0x7FFF_FFFF;if(!classes.TryGetValue(classId,out className))throw new InvalidDataException($"JWW class PID {classId} has not been defined.");}
   // Each new object takes a map id here even though only RegisterObject stores it.
   return new JwwObjectToken(className,nextMapId++,null);
  }
  internal void RegisterObject(uint objectId,object value){if(objectId==0||value==null)throw new ArgumentException("A new JWW object must have a PID and value.");objects[objectId]=value;}
  public void Dispose()=>reader.Dispose();
 }
 // Writes the schema tags, class PIDs, object PIDs and variable-length strings consumed by MFC loaders.
 internal sealed class JwwBinaryWriter:IDisposable
 {
  private const ushort BigObjectTag=0x7FFF, ClassTag=0x8000, NewClassTag=0xFFFF;private const uint BigClassTag=0x8000_0000;
  private static readonly Encoding ShiftJis;private readonly BinaryWriter writer;
  static JwwBinaryWriter(){Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);ShiftJis=Encoding.GetEncoding(932);}
  private readonly Dictionary<string,uint> classes=new(StringComparer.Ordinal);
  private readonly Dictionary<object,uint> objects=new(ReferenceEqualityComparer.Instance);
  private uint nextMapId=1;
  internal JwwBinaryWriter(Stream stream,bool leaveOpen=false){writer=new BinaryWriter(stream,Encoding.UTF8,leaveOpen);}
  internal long Position=>writer.BaseStream.Position;
  internal void Write(byte value)=>writer.Write(value);internal void Write(ushort value)=>writer.Write(value);internal void Write(short value)=>writer.Write(value);
  internal void Write(uint value)=>writer.Write(value);internal void Write(int value)=>writer.Write(value);internal void Write(long value)=>writer.Write(value);
  internal void Write(double value)=>writer.Write(value);internal void Write(byte[] value)=>writer.Write(value);
  internal void WriteMfcString(string value)
  {
   value??="";
   byte[] shiftJis=ShiftJis.GetBytes(value);
   // Text that does not survive a Shift-JIS round trip unchanged goes out as UTF-16 behind FF FFFE
   // with its length in characters.
   bool unicode=!string.Equals(ShiftJis.GetString(shiftJis),value,StringComparison.Ordinal);
   if(unicode)
   {
    Write((byte)0xFF);Write((ushort)0xFFFE);WriteStringLength((ulong)value.Length);
    Write(Encoding.Unicode.GetBytes(value));return;
   }
   WriteStringLength((ulong)shiftJis.Length);Write(shiftJis);
  }
  /// <summary>
  /// Mirrors ReadMfcString; 0xFFFE is kept out of the ushort form because the reader takes it as
  /// the UTF-16 marker, so that length uses FF FFFF and a uint.
  /// </summary>
  private void WriteStringLength(ulong length)
  {
   if(length<0xFF){Write((byte)length);return;}
   if(length<0xFFFE){Write((byte)0xFF);Write((ushort)length);return;}
   if(length<0xFFFFFFFF){Write((byte)0xFF);Write((ushort)NewClassTag);Write((uint)length);return;}
   Write((byte)0xFF);Write((ushort)NewClassTag);Write(uint.MaxValue);Write((long)length);
  }
  internal void WriteCount(ulong count)
  {
   if(count<0xFFFF){Write((ushort)count);return;}
   if(count<uint.MaxValue){Write((ushort)NewClassTag);Write((uint)count);return;}
   Write((ushort)NewClassTag);Write(uint.MaxValue);Write((long)count);
  }
  /// <summary>
  /// Returns true only when a new object record was started and its body must be written next; null
  /// and already-written objects, matched by reference, emit one tag and return false.
  /// </summary>
  internal bool WriteObjectStart(object value,string className,ushort schema)
  {
   if(value==null){Write((ushort)0);return false;}
   if(objects.TryGetValue(value,out uint existing)){WriteMapReference(existing,false);return false;}
   if(!classes.TryGetValue(className,out uint classId))
   {
    Write((ushort)NewClassTag);Write(schema);
    byte[] name=Encoding.ASCII.GetBytes(className);
    if(name.Length>ushort.MaxValue)throw new InvalidDataException("JWW class name is too long.");
    Write((ushort)name.Length);Write(name);classId=nextMapId++;classes[className]=classId;
   }
   else WriteMapReference(classId,true);
   objects[value]=nextMapId++;return true;
  }
  private void WriteMapReference(uint mapId,bool isClass)
  {
   // Ids below 0x7FFF fit one ushort, plus 0x8000 for classes (class 3 is 0x8003); larger ids
   // write the 0x7FFF escape and a uint carrying the class bit at 0x8000_0000.
   if(mapId<BigObjectTag)Write((ushort)(mapId+(isClass?ClassTag:0)));
   else{Write(BigObjectTag);Write(mapId|(isClass?BigClassTag:0));}
  }
  public void Dispose()=>writer.Dispose();
 }
}
