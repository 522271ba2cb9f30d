/*
 * Provides a Web API controller whose parameterless GET reports whether CustomAssembliesResolver
 * loaded its assemblies; the other actions return a fixed value or do nothing.
 */
using System.Net.Http;
using System.Web.Http;
using System.Collections.Generic;
using WelroVo;
using Newtonsoft.Json;

	public class errorExController : ApiController
	{
		public IEnumerable<string> Get()
		{
			if (CustomAssembliesResolver.isLoaded)
			{
				return new string[] { "Ready and set" }; 
			}
			return new string[] { "Invalid Licence.", "Please contact administrator" }; 
		}

		public string Get(int id)
		{
			return "value";
		}

		public void Post([FromBody]string value)
		{
		}

		public void Put(int id, [FromBody]string value)
		{
		}

		public void Delete(int id)
		{
		}
	}
