using System;
using System.Collections.Generic;


namespace GoogleSheets
{
  /// <summary> * This class is used to generate a Json String of the reponse returned in Xml format
	/// </summary>
  internal class JsonScopeStack
  {
    /// <summary> * Stack of the open JSON scopes
    /// </summary>
    private GrowableList<JsonScope> scopes;

    /// <summary> * Current active depth
    /// </summary>
    private int depth = -1;

    private bool suppressSingleValues = true;

    /// <summary> * This boolean here is to enable having the ToString() method supress a trailing comma so that we can generate a clean Json String (almost always true unless specifically disabled in the driver).
    /// </summary>
    private bool trimEmpty = true;

    /// <summary> * Initialization of class
    /// </summary>
    public JsonScopeStack()
    {
      scopes = new GrowableList<JsonScope>();
      depth = -1;
    }

    /// <summary> * This method returns whether no JSON object is currently open
    /// </summary>
    public bool IsEmpty()
    {
      bool empty = depth < 0;
      return empty;
    }

    /// <summary> * This method returns the current depth of the JsonWriter
    /// </summary>
    public int GetCount()
    {
      int count = depth + 1;
      return count;
    }

    /// <summary> * This method adds a JSON element or object (i.e., a key that has a value as an object instead of a string)
    /// @param key  
    /// </summary>
    public void PushScope(string key)
    {
      scopes.Add(new JsonScope(key, suppressSingleValues, this.trimEmpty));
      ++depth;
    }

    /// <summary> * This method ends a nested JSON object level
    /// </summary>
    public void PopScope()
    {
      scopes.K(depth).Finish();
      scopes.y(depth);
      --depth;
    }

    public bool IsTopEmpty()
    {
      bool empty = scopes.K(depth).IsEmpty();
      return empty;
    }

    /// <summary> * This method returns the contents of the current object node in the JsonWriter
    /// </summary>
    public string CurrentName()
    {
      string name = scopes.K(depth).GetName();
      return name;
    }

    /// <summary> * This method returns the contents of the current JSON object
    /// </summary>
    /// <returns> * String containing JSON of the current XmlWriter
    /// </returns>
    public string GetCurrentValue()
    {
      string value = scopes.K(depth).ToString();
      return value;
    }

    /// <summary> * This method adds an JSON array, containing only values (i.e., no key/values
    /// @param key  
    /// </summary>
    public void AppendToAllScopes(string key)
    {
      for (int i = 0; i <= depth; ++i)
      {
        scopes.K(i).OpenObject(key);
      }
    }

    /// <summary> * This method ends a JSON array node containing only values (i.e., no key/values
    /// </summary>
    public void CloseAll()
    {
      for (int i = 0; i <= depth; ++i)
      {
        scopes.K(i).CloseObject();
      }
    }

    /// <summary> * This method adds an JSON array, containing object elements and appears within objects (i.e., JSON Object with a key/value pair, whereby the value is an array
    /// @param key  
    /// </summary>
    public void AddValueToAll(string key)
    {
      for (int i = 0; i <= depth; ++i)
      {
        scopes.K(i).OpenArray(key);
      }
    }

    /// <summary> * This method ends a JSON array, containing object elements and appears within objects (i.e., JSON Object with a key/value pair, whereby the value is an array
    /// </summary>
    public void EndAll()
    {
      for (int i = 0; i <= depth; ++i)
      {
        scopes.K(i).CloseArray();
      }
    }

    /// <summary> * This method adds a JSON element and value to the JSON response string, where the value is a scalar type 
    /// @param key
    /// @param value  
    /// </summary>
    public void AddPairToAll(string key, string value)
    {
      for (int i = 0; i <= depth; ++i)
      {
        scopes.K(i).AddProperty(key, value);
      }
    }
  }
}
