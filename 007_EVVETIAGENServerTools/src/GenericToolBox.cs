// The namespaces CSqlDbManager and RecoverAction import; none of their types is used.
namespace GenericToolBox
{
	namespace Collections
	{
	}
}
