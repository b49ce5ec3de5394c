using App.WindowsService;

// The ReportUpload service: uploads the requested reports every minute (Worker, ReportService).
// Settings (appsettings.json beside the program, or environment variables of the same name):
// ReportBackendUrl, DcsOnlineServer.
IHost host = Host.CreateDefaultBuilder(args)
    .UseContentRoot(AppContext.BaseDirectory)
    .UseWindowsService(options => options.ServiceName = "ReportUpload")
    .ConfigureServices(services =>
    {
        services.AddHttpClient<ReportService>();
        services.AddHostedService<Worker>();
    })
    .Build();

await host.RunAsync();
