/*
 * Declares get/set pairs for key, depth, index, count, an array flag and an oIN token, plus
 * getter-only IsObject and IsRoot.
 */
namespace ODataProvider {
	internal interface IJsonCursor {
		void SetKey(string key);
		string GetKey();
		void SetDepth(int depth);
		int GetDepth();
		void SetIndex(int index);
		int GetIndex();
		void SetCount(int count);
		int GetCount();
        void SetIsArray(bool isArray);
        bool IsArray();
		bool IsObject();
        bool IsRoot();
        void SetToken(oIN token);
        oIN GetToken();
	}
}
