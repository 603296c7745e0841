// The Agent tests' S3 server: npm's @20minutes/s3rver (an S3 emulator), installed into
// node_modules/ here by start-s3.sh. The package asks for node 24 and ships no start file;
// its cli runs on node 20. Arguments are the cli's (-d folder -a address -p port --configure-bucket name).
require('./node_modules/@20minutes/s3rver/lib/cli.js').parseAsync(process.argv).catch((e) => { console.error(e); process.exit(1) })
