// The namespace of the library's other register model, which four service-object files import; nothing of it is used.
namespace Lanvarel.alpha400Net.Devices.MS115
{
}
