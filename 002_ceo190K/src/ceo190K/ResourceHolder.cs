using ceo19.d.xC;
namespace ceo190K {
internal class ResourceHolder : LN {
public void yO() {
// Releases the held resource at most once; clearing D makes repeated calls do nothing.
bool isEmpty = D == null;
if (!isEmpty) { D.nF(); D = null; }
}
public IrY D = null;
public ResourceHolder() {
}
}

}
