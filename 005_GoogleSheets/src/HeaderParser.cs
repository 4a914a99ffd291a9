/*
 * Parses CRLF-separated "Name: value" lines into a HeaderCollection, joining continuation lines
 * that start with a space or tab. Static helpers split a single line, find an entry by name and
 * unfold folded values.
 */
using System;

namespace GoogleSheets
{
 internal sealed class HeaderParser
 {
  private static bool IsWhitespace(char ch) {
   return ch == ' ' || ch == '\t';}
  private String text = "";
  private HeaderCollection headers = new HeaderCollection();
  internal HeaderParser() {
  }
  /// <summary>
  /// A line starting with whitespace is a continuation and yields "". A line with no colon yields
  /// the whole line, and "Host: x" yields "Host".
  /// </summary>
  internal static String ParseName(String line) {
   if(line == null || line.Length == 0 || IsWhitespace(line[0])) {
    return ""; }
   int colon = line.IndexOf(':');
   if(colon == - 1) {
    colon = line.Length; }
   return StringHelper.Substring(line, 0, colon);}
  /// <summary>
  /// Prefers ": ", so "A: b" and "A:b" both give "b"; a continuation line is returned whole, and a
  /// line with no colon gives "".
  /// </summary>
  internal static String ParseValue(String line) {
   if(line == null || line.Length == 0 || IsWhitespace(line[0])) {
    return StringHelper.SubstringFrom(line, 0); }
   int index = line.IndexOf(": ");
   if(index != - 1) {
    return StringHelper.SubstringFrom(line, index + 2); }
   index = line.IndexOf(':');
   return index == - 1 ? "" : StringHelper.SubstringFrom(line, index + 1);}
  public static void ParseHeadersQuietly(HeaderCollection target, String source) {
   ParseHeaders(target, source, (String[])null);}
  /// <summary>
  /// Clears target first. Invalid lines are skipped, and error[0] keeps only the message for the
  /// last one.
  /// </summary>
  public static void ParseHeaders(HeaderCollection target, String source, String[] error) {
   target.Clear();
   if(source == null || source.Length == 0) {
    return; }
   int position = 0;
   while(position < source.Length) {
    String line = "";
    // Builds one logical line, keeping CRLF before each whitespace-led continuation: "A: 1\r\n
    // 2\r\nB: 3" gives "A: 1\r\n 2", then "B: 3".
    while(position < source.Length) {
     int end = source.IndexOf("\r\n", position);
     if(end == - 1) {
      int start = position;
      position = source.Length;
      line += StringHelper.SubstringFrom(source, start);
      break; }
     line += StringHelper.Substring(source, position, end);
     position = end + 2;
     if(position == source.Length || ! IsWhitespace(source[position])) {
      break; }
     line += "\r\n"; }
    if(line.Length == 0) {
     continue; }
    int index = 0;
    bool quoted = false;
    // Splits at the first colon outside double quotes, so "\"a:b\": c" splits after the closing
    // quote.
    while(index < line.Length) {
     char ch = line[index];
     if(ch == '\"') {
      quoted = ! quoted; }
     if(ch == ':' && ! quoted) {
      break; }
     index ++; }
    if(index >= line.Length) {
     if(error != null) {
      error[0] = "Invalid header line '"+line+"'."; }
     continue; }
    String name = StringHelper.Substring(line, 0, index ++).Trim();
    while(index < line.Length && IsWhitespace(line[index])) {
     index ++; }
    String value = StringHelper.SubstringFrom(line, index).Trim();
    // An empty name hands the value to the entry returned by target.u().
    if(name.Length == 0) {
     ((HeaderEntry)target.u()).s(value); }
    else {
     target.W(new HeaderEntry(name, value)); } }
  }
  /// <summary>
  /// Returns the first entry whose d(name) is true; returns null for a null collection or no match.
  /// </summary>
  public static HeaderEntry FindHeader(HeaderCollection collection, String name) {
   if(collection == null) {
    return null; }
   for(int index = 0; index < collection.g(); index ++) {
    HeaderEntry entry = (HeaderEntry)collection.d(index);
    if(entry.d(name)) {
     return entry; } }
   return null;}
  /// <summary>
  /// Drops each CRLF that precedes whitespace and keeps the others: "a\r\n b" gives "a b", and a
  /// trailing CRLF is dropped.
  /// </summary>
  public static String UnfoldLines(String value) {
   String result = "";
   int position = 0;
   while(position < value.Length) {
    int end = value.IndexOf("\r\n", position);
    if(end < 0) {
     result += StringHelper.SubstringFrom(value, position);
     position = value.Length; }
    else {
     result += StringHelper.Substring(value, position, end);
     position = end + 2;
     if(position < value.Length && ! IsWhitespace(value[position])) {
      result += "\r\n"; } } }
   return result;} }}
