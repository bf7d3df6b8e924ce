// Namespaces that command files import but that hold no types of their own.
namespace FendaVik.Commands.Base
{
}

namespace FendaVik.Entities
{
}
