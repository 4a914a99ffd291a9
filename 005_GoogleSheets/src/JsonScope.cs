using System;
using System.Xml;


namespace GoogleSheets
{
  using System.Linq;
  
  /// <summary> * This class contains the logic to build up a Json Formatted string from a Xml String (via the
	/// XmlWriter class).  
	/// </summary>
  internal sealed class JsonScope
  {
    /// <summary> * name Of Json Node
    /// </summary>
    private string name = "";

    private int listType = StateStart;

    /// <summary> * head of the linked list of current level
    /// </summary>
    private CategoryKind current = null;

    private bool closed = true;

    /// <summary> * Determines if we should supress a dataarray if it only contains one value (we should)
    /// </summary>
    private bool suppressSingleValues = true;

    /// <summary> * Clear comma from end of JsonBlock or Array String (if it exists)
    /// </summary>
    private bool trimEmpty = true;

    public JsonScope(string name, bool suppressSingleValues, bool trimEmpty)
    {
      this.name = name;
      this.suppressSingleValues = suppressSingleValues;
      this.trimEmpty = trimEmpty;
    }

    /// <summary> * This method returns the current key of the JsonNode that contains this dataarray or object list
    /// </summary>
    public string GetName()
    {
      return name;
    }

    /// <summary> * This method returns of the current JsonList has been closed or not
    /// </summary>
    /// <returns>  
    /// </returns>
    public bool IsEmpty()
    {
      return closed;
    }

    /// <summary> * This method returns the Json string that was built up during the driver's execution with calls to the JsonWriter (which is built up of these JsonLinkedLists)
    /// </summary>
    /// <returns>  
    /// </returns>
    public override string ToString()
    {
      TextBuilder builder = new TextBuilder();
      this.current.K("",builder,suppressSingleValues);
      string result = "";
      if (trimEmpty && 2 == builder.K())
      {
        if ('[' == builder.m(0) && ']' == builder.m(1)) {
			result = "";
		} else if ('{' == builder.m(0) && '}' == builder.m(1)) {
			result = "";
		} else {
			result = builder.ToString();
		}
      }
      else
      {
        result = builder.ToString();
      }
      return result;
    }

    /// <summary> * This method signifies the end of a JSON object list
    /// </summary>
    public void Finish()
    {
      this.current.v();
    }

    /// <summary> * This method adds a JSON array, which contains only values 
    /// @param key  
    /// </summary>
    public void OpenObject(string key)
    {
      if (null == this.current)
      {
        this.current = new CategoryKind(JsonNodeKind.k);
		listType = StateStart;
      }
      else
      {
		CategoryKind node = new CategoryKind(JsonNodeKind.k);
		node.R(this.current);
		this.current.E(node);
		this.current = node;
      }

      this.current.v(key);
      closed = false;
    }

    /// <summary> * This method closes off a JSON array, which contains only values 
    /// </summary>
    public void CloseObject()
    {
      if (null != this.current.n())
      {
        this.current = this.current.n();
      }
      else
      {
        closed = true;
      }
    }

    /// <summary> * This method adds a JSON array, which contains object elements 
    /// @param key  
    /// </summary>
    public void OpenArray(string key)
    {
      if (null == this.current)
      {
        this.current = new CategoryKind(JsonNodeKind.x);
        listType = StateOpened;
      }
      else
      {
        if (null == this.current.n() && JsonNodeKind.k == this.current.q())
        {
          listType = StateSeparated;
        }
		CategoryKind node = new CategoryKind(JsonNodeKind.x);
		node.R(this.current);
		this.current.E(node);
		this.current = node;
      }

      this.current.v(key);
      closed = false;
    }

    /// <summary> * This method closes off a JSON array, which contains object elements 
    /// </summary>
    public void CloseArray()
    {
      if (null != this.current.n())
      {
        this.current = this.current.n();
      }
      else
      {
        closed = true;
      }
    }

    /// <summary> * This method adds a JSON element and value to the JSON response string, where the value is a scalar type 
    /// @param key
    /// @param value  
    /// </summary>
    public void AddProperty(string key, string value)
    {
      CategoryKind node = new CategoryKind(JsonNodeKind.O, key, value);
      this.current.E(node);
    }

    public static int StateOpened = 0;

    public static int StateStart = 1;

    public static int StateSeparated = 2;
  }
}
