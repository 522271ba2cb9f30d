/*
 * Configures the OWIN-hosted Web API with a custom assembly resolver, attribute and convention
 * routes, ExceptionLog and ExceptionWatch for errors, HttpLoggingMiddleware ahead of Web API, and
 * Swagger. CustomAssembliesResolver loads an assembly from ReaderResolver's bytes and calls its
 * ReadData to get a second assembly. It then runs that assembly's RCL.AppConfiguration.Initialize
 * and records success in the static isLoaded flag. On any failure it loads DummyWebService.dll
 * from the base directory instead.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web.Http;
using Microsoft.Owin.Hosting;
using Owin;

public class Startup
{
    public void Configuration(IAppBuilder appBuilder)
    {
        var config = new HttpConfiguration();
        config.Services.Replace(typeof(System.Web.Http.Dispatcher.IAssembliesResolver), new CustomAssembliesResolver());
        config.MapHttpAttributeRoutes();
        // Convention routes for the controllers without attribute routes, such as errorEx.
        config.Routes.MapHttpRoute("DefaultApi", "api/{controller}/{id}", new { id = RouteParameter.Optional });

         config.Services.Replace(typeof (System.Web.Http.ExceptionHandling.IExceptionLogger), new ExceptionLog());
         config.Services.Replace(typeof (System.Web.Http.ExceptionHandling.IExceptionHandler), new ExceptionWatch());

        // Because this is registered before UseWebApi, the middleware sees each request first and
        // sees the Web API response last.
        appBuilder.Use(typeof(HttpLoggingMiddleware));

        WelroVo.SwaggerConfig.Register(config);

        appBuilder.UseWebApi(config);
    }

    
}


internal class CustomAssembliesResolver : System.Web.Http.Dispatcher.DefaultAssembliesResolver
{
	public  static bool isLoaded = false;

	public override ICollection<Assembly> GetAssemblies()
	{
		Assembly asm = null;
		ICollection<Assembly> baseAssemblies = base.GetAssemblies();

		// Manager Layer
		Assembly libManagerAssembly = null;
		Assembly _dummyAssembly = null;
		try
		{
			asm = AppDomain.CurrentDomain.Load(
				WelroVo.Resolvers.ReaderResolver.Resolve());

			if (!baseAssemblies.Contains(asm))
			{
				baseAssemblies.Add(asm);
			}

			libManagerAssembly = (Assembly) asm.GetType("WelroVo.DataReader.RclDataReader")
				.GetMethod("ReadData").Invoke(null, null);

			Console.WriteLine(libManagerAssembly.FullName.ToString());

			// start rcl lib

			libManagerAssembly.GetType("RCL.AppConfiguration").GetMethod("Initialize").Invoke(null,null); 
				
			isLoaded = true;
		}
		catch (Exception e)
		{
			// A failure in loading, in reflection or in Initialize lands here, which sends the
			// code down the DummyWebService.dll path below.
			isLoaded = false;
		}

		if (!isLoaded)
		{
			_dummyAssembly = AppDomain.CurrentDomain.Load(File.ReadAllBytes(
				AppDomain.CurrentDomain.BaseDirectory + "\\DummyWebService.dll"));

			if (!baseAssemblies.Contains(_dummyAssembly))
			{
				baseAssemblies.Add(_dummyAssembly);
			}
		}

		if (!baseAssemblies.Contains(libManagerAssembly))
		{
			baseAssemblies.Add(libManagerAssembly);
		}

		return baseAssemblies;
	}


	/// <summary>
	/// Adds asm only when it is not already present, and returns the same collection that was
	/// passed in.
	/// </summary>
	public ICollection<Assembly> addAssembly(ICollection<Assembly> assemblies, Assembly asm)
	{
		if (!assemblies.Contains(asm))
		{
			assemblies.Add(asm);
		}

		return assemblies;
	}
}
