using ceo19.d.xC;
namespace ceo190K {
internal class ResourceHolder : IResourceHolder {
public void Release() {
// Releases the held resource at most once; clearing Resource makes repeated calls do nothing.
bool isEmpty = Resource == null;
if (!isEmpty) { Resource.Release(); Resource = null; }
}
public IReleasable Resource = null;
public ResourceHolder() {
}
}

}
