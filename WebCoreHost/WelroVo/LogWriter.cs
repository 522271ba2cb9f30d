/*
 * Declares an empty LogWriter class with only a parameterless constructor.
 */
namespace WelroVo
{
	class LogWriter
	{


		public LogWriter() {

		}
	}
}
