/*
 * Holds one process-wide value, read as the timeout for each web service request.
 */
using System.Windows.Forms;

namespace MiFacturaServices
{
    public static class Configuracion
    {

        public static int tiempoespera { get; set; }

    }
}
