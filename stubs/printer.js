// Stand-in for the Zebra label printer's raw port, for runs and tests on this machine only.
// Listens on 127.0.0.1:9100 and saves the bytes of each connection as one numbered job file,
// job-0001.zpl, job-0002.zpl, ..., in the given folder, printing one line per job.
// Usage: node printer.js [folder]   (folder printer-jobs by default)
const fs = require("fs");
const net = require("net");
const path = require("path");

const folder = path.resolve(process.argv[2] || "printer-jobs");
fs.mkdirSync(folder, { recursive: true });
let count = 0;

net.createServer((socket) => {
  const chunks = [];
  socket.on("data", (chunk) => chunks.push(chunk));
  socket.on("end", () => {
    const file = path.join(folder, `job-${String(++count).padStart(4, "0")}.zpl`);
    const data = Buffer.concat(chunks);
    fs.writeFileSync(file, data);
    console.log(`printer stand-in: job ${count}, ${data.length} bytes -> ${file}`);
  });
  socket.on("error", () => {});
}).listen(9100, "127.0.0.1", () => console.log(`printer stand-in on 127.0.0.1:9100, jobs in ${folder}`));
