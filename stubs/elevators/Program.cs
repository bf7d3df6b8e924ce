// Stand-ins for the elevator servers 002_JallaTra talks to in VirtualElevator mode (hosts these
// machines lack), on 127.0.0.1 with ports from the command line:
//
//   dotnet ElevatorStandIns.dll kone --port 5001 [--port 5002] [--heartbeat SECONDS] [--at SECONDS COMMAND]...
//   dotnet ElevatorStandIns.dll tke [--message-port 8041] [--heartbeat-port 8038] [--service-port 8040] [--at SECONDS COMMAND]...
//
// Each prints one line per message it receives. Commands come from standard input or, after a
// delay, from --at (see KoneServer.cs and TkeServer.cs for the commands each understands).
namespace ElevatorStandIns;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length == 0 || (args[0] != "kone" && args[0] != "tke"))
        {
            Console.Error.WriteLine("usage: ElevatorStandIns kone|tke [options]");
            return 2;
        }
        var options = new Dictionary<string, List<string>>();
        var scheduled = new List<(double Seconds, string Command)>();
        for (int i = 1; i + 1 < args.Length; i += 2)
        {
            if (args[i] == "--at") scheduled.Add((double.Parse(args[++i]), args[i + 1]));
            else (options.TryGetValue(args[i], out var values) ? values : options[args[i]] = new()).Add(args[i + 1]);
        }
        int Option(string name, int fallback) => options.TryGetValue(name, out var values) ? int.Parse(values[0]) : fallback;

        Action<string> execute;
        if (args[0] == "kone")
        {
            var ports = options.TryGetValue("--port", out var values) ? values.Select(int.Parse).ToList() : new List<int>();
            if (ports.Count == 0) { Console.Error.WriteLine("kone needs --port"); return 2; }
            execute = new KoneServer(ports, Option("--heartbeat", 5)).Execute;
        }
        else
        {
            execute = new TkeServer(Option("--message-port", 8041), Option("--heartbeat-port", 8038), Option("--service-port", 8040)).Execute;
        }
        foreach (var (seconds, command) in scheduled)
            Task.Delay(TimeSpan.FromSeconds(seconds)).ContinueWith(_ => Run(execute, command));
        string line;
        while ((line = Console.ReadLine()) != null) Run(execute, line);
        Thread.Sleep(Timeout.Infinite);
        return 0;
    }

    static void Run(Action<string> execute, string command)
    {
        if (string.IsNullOrWhiteSpace(command)) return;
        try { execute(command); }
        catch (Exception ex) when (ex is FormatException || ex is IndexOutOfRangeException || ex is OverflowException) { Log($"{command}: {ex.Message}"); }
    }

    public static void Log(string line) => Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {line}");
}
