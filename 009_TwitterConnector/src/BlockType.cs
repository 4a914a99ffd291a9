namespace Twitter.Connector
{
  internal sealed class BlockType : GIV
  {
    static BlockType()
    {
      Y = 0;
      o = 1;
      I = 2;
    }
  }
}
