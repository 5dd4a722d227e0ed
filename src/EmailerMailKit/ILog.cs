namespace Emailer
{
    /// <summary>
    /// Registro de los pasos de un envío: nivel 0 paso, 1 correo enviado, 2 error.
    /// </summary>
    public interface ILog
    {
        void Register(string texto, int nivel = 0);
    }
}
