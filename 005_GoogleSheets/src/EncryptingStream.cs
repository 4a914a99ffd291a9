/*
 * Buffers written bytes and passes them through an ICryptoTransform to a wrapped ByteSink. A full
 * buffer goes through TransformBlock. Flush sends any remainder through TransformFinalBlock and
 * flushes the output, and Close flushes before closing the output.
 */
using System;
using System.Security.Cryptography;

namespace GoogleSheets
{
 internal sealed class EncryptingStream : ByteSink
 {
  private ByteSink output = null;
  private ICryptoTransform transform = null;
  private byte[] buffer = null;
  private int count = 0;
  private int readOffset = 0;
  private int readLength = 0;
  private int markPosition = - 1;
  private bool isClosed = false;
  public EncryptingStream(ByteSink output, ICryptoTransform transform){
   this.output = output;
   this.transform = transform;
   // Capacity is AlgorithmHelper.p(transform) times 10000 bytes.
   this.buffer = new byte[AlgorithmHelper.p(transform) * 10000];}
  public override void Flush() {
   FlushBlock( true );
   output.Flush();}
  public override void WriteByte(int value) {
   // Flushes before storing, so a full buffer is held until the next byte arrives.
   if(count >= this.buffer.Length) {FlushBlock( false );}
   this.buffer[count ++] = (byte)value;}
  public override void Write(byte[] data) {WriteRange(data, 0, data.Length);}
  public override void WriteRange(byte[] data, int offset, int length) {
   int written = 0;
   while(written < length) {
    if(count >= this.buffer.Length) {FlushBlock( false );}
    int chunk = Math.Min(length - written, this.buffer.Length - count);
    BinaryUtil.A(data, offset + written, this.buffer, count, chunk);
    written += chunk;
    count += chunk; }}
  public void FlushBlock(bool isFinal) {
   // With nothing pending, Flush calls no transform.
   if(count == 0) {
    return; }
   try {
    // Only a full, non-final buffer uses TransformBlock, with output sized from AlgorithmHelper.E;
    // a partial or final buffer uses TransformFinalBlock.
    if(count == this.buffer.Length && ! isFinal) {
     byte[] encrypted = new byte[AlgorithmHelper.E(this.transform) * 10000];
     int encryptedLength = this.transform.TransformBlock(this.buffer, 0, count, encrypted, 0);
     output.WriteRange(encrypted, 0, encryptedLength); }
    else {
     output.Write(this.transform.TransformFinalBlock(this.buffer, 0, count)); }
   } catch(Exception ex) {
    throw new CryptoException(2801, "Error Encrypting data: "+CryptoException.GetMessage(ex)); }
   count = 0; }
  public override void Close() {
   Flush();
   output.Close();} }}
