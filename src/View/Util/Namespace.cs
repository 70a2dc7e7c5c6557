// Three views import Aufgaben.View.Util; none of them uses a type from it. This declares the
// namespace so their using directives resolve.
namespace Aufgaben.View.Util;
