' The task and plugin services hosted here are registered by the server at its start.
<Assembly: Sydatra.Services.ServiceAssembly(Server:=True)>
