// Stand-in for the Owin package (not served here): the application builder that a Startup class
// fills. Only what WebCoreHost calls.
namespace Owin
{
    public interface IAppBuilder
    {
        /// <summary>
        /// Adds a middleware type to the pipeline, in order; it is made with the next middleware
        /// and then args.
        /// </summary>
        IAppBuilder Use(object middleware, params object[] args);
    }
}
