namespace Twitter.Connector
{
  internal sealed class BlockType : BlockTypeBase
  {
    static BlockType()
    {
      Y = 0;
      o = 1;
      I = 2;
    }
  }
}
