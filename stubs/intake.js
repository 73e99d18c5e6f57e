// Stand-in for the intake web host (the agent's setting IntakeHost), a server that can't be had
// here: a small HTTP server on 127.0.0.1 serving the paths that Properties/Settings.Designer.cs
// names. Usage: node intake.js PORT LATEST_VERSION
const http = require('http');
const fs = require('fs');
const path = require('path');
const crypto = require('crypto');
const blob = require('@azure/storage-blob');

const [port, latest] = process.argv.slice(2);
const blobHost = 'http://127.0.0.1:10000/devstoreaccount1';
const container = 'etl';
// Azurite's development account; its name and key are public and the same everywhere.
const account = new blob.StorageSharedKeyCredential('devstoreaccount1',
    'Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==');

// A fresh blob name and a SAS that may only create and write that blob.
function newUpload() {
    const blobName = crypto.randomUUID() + '.etl.gz';
    const sas = blob.generateBlobSASQueryParameters({
        containerName: container, blobName, permissions: blob.BlobSASPermissions.parse('cw'),
        expiresOn: new Date(Date.now() + 3600 * 1000)
    }, account).toString();
    return { uri: `${blobHost}/${container}/${blobName}`, sas };
}

// Compares dotted versions part by part: 1 when a is later than b, -1 when earlier, else 0.
function compareVersions(a, b) {
    const x = a.split('.').map(Number), y = b.split('.').map(Number);
    for (let i = 0; i < Math.max(x.length, y.length); i++) {
        const d = (x[i] || 0) - (y[i] || 0);
        if (d) return Math.sign(d);
    }
    return 0;
}

const page = (title, body) => `<!DOCTYPE html><html><head><title>${title}</title></head><body>${body}</body></html>`;

// The report page: its script calls what ScriptInterface offers through window.external.
function reportPage() {
    return page('Send performance report', `
<p>Performance trace of user <b id="user"></b>, version <b id="vernum"></b>.</p>
<button onclick="window.external.UploadEtl(upload.uri, upload.sas); window.external.Close()">Send</button>
<button onclick="window.external.Cancel()">Cancel</button>
<a href="#" onclick="window.external.ShowTermsPopup(); return false">Terms of use</a>
<script>
var upload = ${JSON.stringify(newUpload())};
document.getElementById('user').textContent = window.external.UserId();
document.getElementById('vernum').textContent = window.external.Vernum();
</script>`);
}

const routes = {
    '/Xperf/Args': () => ['application/json', fs.readFileSync(path.join(__dirname, 'xperf-args.json'))],
    '/Report/Create': () => ['text/html', reportPage()],
    '/Home/Terms': () => ['text/html', page('Terms of use', '<p>Traces are used to find performance problems only.</p>')],
    '/Home/CheckPluginVersion': () => ['text/html', page('Upgrade', `<p>Version ${latest} of AcPerfMonAgent is available.</p>`)],
    '/Home/IsNewerPluginAvailable': (query) => ['application/json', JSON.stringify({
        Newer: compareVersions(latest, query.get('version') || '0') > 0,
        Model: { Name: query.get('name'), CurrentVersion: latest, Installer: '/Home/CheckPluginVersion' }
    })]
};

new blob.BlobServiceClient(blobHost, account).getContainerClient(container).createIfNotExists()
    .catch((e) => console.error('blob store: ' + e.message));

http.createServer((req, res) => {
    const url = new URL(req.url, 'http://127.0.0.1');
    const route = routes[url.pathname];
    console.log(req.method, req.url, route ? 200 : 404);
    if (!route) {
        res.writeHead(404).end();
        return;
    }
    const [type, body] = route(url.searchParams);
    res.writeHead(200, { 'Content-Type': type }).end(body);
}).listen(port, '127.0.0.1');
