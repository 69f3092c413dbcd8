#!/usr/bin/env python3
"""Azure stand-in: a plain HTTPS server on loopback that answers the REST calls of the Azure
management suite from data files describing one tenant (data/tenant.json).

It serves, under one base address:
  - the sign-in authority (ADAL): /{tenant}/oauth2/token, /{tenant}/oauth2/authorize,
    /common/discovery/instance, /common/userrealm/{user}; tokens are HMAC-signed JWTs;
  - Resource Manager: /subscriptions/... (resource groups, resources, deployments, providers,
    virtual machines with instance view and start/powerOff/deallocate/restart/delete, storage
    account keys, VM sizes, role definitions/assignments (list, create, delete), classic
    administrators, activity log events, usage aggregates and rate card);
  - the classic Service Management API (x-ms-version header): /subscriptions and
    /{subscriptionId}/services/... (cloud services, role operations, certificates, images,
    storage services, virtual networks, network security groups, SQL servers);
  - Graph: /{tenant}/users, groups, servicePrincipals, applications, directoryObjects.
On plain HTTP, from the storage port on, the storage services of the storage accounts (blob,
queue, table and file: list, properties, container ACLs, peeked messages, table entities),
path-style with Shared Key.
Changes (VM power state, deletions, role assignments) are kept in memory until restart.
"""
import argparse
import base64
import copy
import datetime
import email.utils
import hashlib
import hmac
import json
import os
import re
import ssl
import sys
import threading
import time
import urllib.parse
import uuid
import xml.sax.saxutils
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

ARM_PAGE = 100


def now_utc():
    return datetime.datetime.now(datetime.timezone.utc)


def iso(dt):
    return dt.strftime("%Y-%m-%dT%H:%M:%S.%f")[:-3] + "Z"


def parse_time(text):
    text = text.strip().strip("'")
    text = re.sub(r"(\.\d{6})\d+", r"\1", text)
    if text.endswith("Z"):
        text = text[:-1] + "+00:00"
    dt = datetime.datetime.fromisoformat(text)
    if dt.tzinfo is None:
        dt = dt.replace(tzinfo=datetime.timezone.utc)
    return dt


def b64url(data):
    return base64.urlsafe_b64encode(data).rstrip(b"=").decode()


def b64url_decode(text):
    return base64.urlsafe_b64decode(text + "=" * (-len(text) % 4))


class HttpError(Exception):
    def __init__(self, status, code, message):
        super().__init__(message)
        self.status, self.code, self.message = status, code, message


class Tenant:
    """The tenant's data, loaded from the data file; changes stay in memory."""

    def __init__(self, data_dir, secret):
        with open(os.path.join(data_dir, "tenant.json"), encoding="utf-8") as f:
            self.data = resolve_times(json.load(f), now_utc())
        self.secret = secret
        self.lock = threading.RLock()
        self.page_size = int(os.environ.get("AZURE_STANDIN_PAGESIZE", self.data.get("pageSize", ARM_PAGE)))
        t = self.data["tenant"]
        self.tenant_id, self.domains = t["id"], [d.lower() for d in [t["domain"]] + t.get("otherDomains", [])]

    # ---- tokens -------------------------------------------------------------------------------
    def is_tenant(self, name):
        return name.lower() in self.domains or name.lower() == self.tenant_id or name.lower() in ("common", "organizations", "myorganization")

    def sign(self, claims):
        header = b64url(json.dumps({"typ": "JWT", "alg": "HS256"}).encode())
        body = b64url(json.dumps(claims).encode())
        sig = hmac.new(self.secret, (header + "." + body).encode(), hashlib.sha256).digest()
        return header + "." + body + "." + b64url(sig)

    def verify(self, token):
        try:
            header, body, sig = token.split(".")
            good = hmac.new(self.secret, (header + "." + body).encode(), hashlib.sha256).digest()
            if not hmac.compare_digest(b64url_decode(sig), good):
                return None
            claims = json.loads(b64url_decode(body))
            return claims if claims.get("exp", 0) > time.time() else None
        except (ValueError, TypeError):
            return None

    def user(self, name_or_id):
        for u in self.data.get("users", []):
            if name_or_id.lower() in (u["objectId"].lower(), u.get("userPrincipalName", "").lower()):
                return u
        return None

    def issue(self, resource, client_id, user=None, scope="user_impersonation"):
        issued = int(time.time())
        lifetime = int(self.data.get("tokenLifetimeSeconds", 3600))
        claims = {"aud": resource, "iss": "https://sts.windows.net/%s/" % self.tenant_id, "iat": issued, "nbf": issued,
                  "exp": issued + lifetime, "appid": client_id, "tid": self.tenant_id, "ver": "1.0"}
        answer = {"token_type": "Bearer", "scope": scope, "expires_in": str(lifetime), "ext_expires_in": str(lifetime),
                  "expires_on": str(issued + lifetime), "not_before": str(issued), "resource": resource}
        if user is not None:
            names = {"oid": user["objectId"], "upn": user["userPrincipalName"], "unique_name": user["userPrincipalName"],
                     "name": user.get("displayName", ""), "given_name": user.get("givenName", ""),
                     "family_name": user.get("surname", ""), "tid": self.tenant_id}
            claims.update(names)
            id_claims = dict(names, aud=client_id, iss=claims["iss"], iat=issued, nbf=issued, exp=issued + lifetime, ver="1.0")
            answer["id_token"] = b64url(json.dumps({"typ": "JWT", "alg": "none"}).encode()) + "." + b64url(json.dumps(id_claims).encode()) + "."
            answer["refresh_token"] = self.sign({"typ": "refresh", "oid": user["objectId"], "appid": client_id,
                                                 "exp": issued + 90 * 24 * 3600})
        else:
            claims["oid"] = client_id
        answer["access_token"] = self.sign(claims)
        return answer

    # ---- subscriptions and resources ------------------------------------------------------------
    def subscription(self, sub_id):
        for s in self.data.get("subscriptions", []):
            if s["subscriptionId"].lower() == sub_id.lower():
                return s
        raise HttpError(404, "SubscriptionNotFound", "The subscription '%s' could not be found." % sub_id)

    def arm_subscription(self, s):
        return {"id": "/subscriptions/" + s["subscriptionId"], "subscriptionId": s["subscriptionId"],
                "displayName": s["displayName"], "state": s.get("state", "Enabled"), "tenantId": self.tenant_id,
                "subscriptionPolicies": s.get("subscriptionPolicies", {"locationPlacementId": "Public_2014-09-01", "quotaId": "PayAsYouGo_2014-09-01", "spendingLimit": "Off"})}

    def groups(self, s):
        out = []
        for g in s.get("resourceGroups", []):
            out.append({"id": "/subscriptions/%s/resourceGroups/%s" % (s["subscriptionId"], g["name"]), "name": g["name"],
                        "type": "Microsoft.Resources/resourceGroups", "location": g["location"], "tags": g.get("tags", {}),
                        "properties": {"provisioningState": g.get("provisioningState", "Succeeded")}})
        return out

    def group(self, s, name):
        for g in self.groups(s):
            if g["name"].lower() == name.lower():
                return g
        raise HttpError(404, "ResourceGroupNotFound", "Resource group '%s' could not be found." % name)

    @staticmethod
    def rg_of(resource_id):
        m = re.search(r"/resourceGroups/([^/]+)", resource_id, re.I)
        return m.group(1) if m else None

    @staticmethod
    def full_type(resource_id):
        """Microsoft.Compute/virtualMachines[/extensions] from an id."""
        m = re.search(r"/providers/(.+)$", resource_id, re.I)
        parts = m.group(1).split("/")
        return "/".join([parts[0]] + parts[1::2])


RELATIVE_TIME = re.compile(r"^@now([-+])(\d+)d(?:(\d\d):(\d\d))?$")


def resolve_times(obj, start):
    """Times in the data file may be relative to the server's start: "@now-6d" is six days ago,
    "@now-6d09:30" is 09:30 UTC six days ago, "@now+30d" a month ahead, so the activity log and
    usage stay recent."""
    if isinstance(obj, dict):
        return {k: resolve_times(v, start) for k, v in obj.items()}
    if isinstance(obj, list):
        return [resolve_times(v, start) for v in obj]
    m = RELATIVE_TIME.match(obj) if isinstance(obj, str) else None
    if m:
        when = start + datetime.timedelta(days=int(m.group(2)) * (1 if m.group(1) == "+" else -1))
        if m.group(3):
            when = when.replace(hour=int(m.group(3)), minute=int(m.group(4)), second=0, microsecond=0)
        return iso(when)
    return obj


def strip_private(obj):
    """Drops the data file's own keys (those starting with '_')."""
    if isinstance(obj, dict):
        return {k: strip_private(v) for k, v in obj.items() if not k.startswith("_")}
    if isinstance(obj, list):
        return [strip_private(v) for v in obj]
    return obj


ODATA_CLAUSE = re.compile(r"^\s*(\w+)\s+(eq|ne|ge|gt|le|lt)\s+'(.*)'\s*$", re.I)


def odata_filter(text):
    """Simple $filter: clauses joined with 'and', each "field op 'value'"; atScope() and
    substringof/startswith are passed through as markers."""
    clauses = []
    if not text:
        return clauses
    for part in re.split(r"\s+and\s+", text, flags=re.I):
        m = ODATA_CLAUSE.match(part)
        if m:
            clauses.append((m.group(1), m.group(2).lower(), urllib.parse.unquote(m.group(3))))
        elif part.strip().lower() == "atscope()":
            clauses.append(("atScope", "eq", ""))
        else:
            raise HttpError(400, "InvalidFilter", "Unsupported $filter clause: %s" % part)
    return clauses


def compare(value, op, wanted):
    if value is None:
        return op == "ne"
    if isinstance(value, str) and re.match(r"^\d{4}-\d{2}-\d{2}T", value) and re.match(r"^\d{4}-\d{2}-\d{2}", wanted):
        a, b = parse_time(value), parse_time(wanted)
    else:
        a, b = str(value).lower(), wanted.lower()
    return {"eq": a == b, "ne": a != b, "ge": a >= b, "gt": a > b, "le": a <= b, "lt": a < b}[op]


class Handler(BaseHTTPRequestHandler):
    server_version = "AzureStandIn/1.0"
    protocol_version = "HTTP/1.1"

    # ---- plumbing -------------------------------------------------------------------------------
    def log_message(self, fmt, *args):
        if os.environ.get("AZURE_STANDIN_LOG"):
            sys.stderr.write("%s %s\n" % (self.log_date_time_string(), fmt % args))

    @property
    def tenant(self):
        return self.server.tenant

    def base(self):
        host = self.headers.get("Host") or "%s:%d" % self.server.server_address[:2]
        return "https://" + host

    def send_json(self, status, obj, extra_headers=None):
        body = b"" if status == 204 else json.dumps(obj).encode()
        self.send_response(status)
        self.send_header("Content-Type", "application/json; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.send_header("x-ms-request-id", str(uuid.uuid4()))
        for k, v in (extra_headers or {}).items():
            self.send_header(k, v)
        self.end_headers()
        self.wfile.write(body)

    def body(self):
        length = int(self.headers.get("Content-Length") or 0)
        return self.rfile.read(length) if length else b""

    def json_body(self):
        raw = self.body()
        try:
            return json.loads(raw) if raw.strip() else {}
        except ValueError:
            raise HttpError(400, "InvalidRequestContent", "The request content is not valid JSON.")

    def do_GET(self):
        self.dispatch("GET")

    def do_POST(self):
        self.dispatch("POST")

    def do_PUT(self):
        self.dispatch("PUT")

    def do_DELETE(self):
        self.dispatch("DELETE")

    def do_PATCH(self):
        self.dispatch("PATCH")

    def dispatch(self, method):
        url = urllib.parse.urlsplit(self.path)
        path = re.sub(r"/+", "/", urllib.parse.unquote(url.path))
        query = {k.lower(): v[-1] for k, v in urllib.parse.parse_qs(url.query, keep_blank_values=True).items()}
        self.query_raw = url.query
        self.graph_request = False
        try:
            with self.tenant.lock:
                self.route(method, path.rstrip("/") or "/", query)
        except HttpError as e:
            if self.graph_request:
                self.send_json(e.status, {"odata.error": {"code": e.code, "message": {"lang": "en", "value": e.message}}})
            else:
                self.send_json(e.status, {"error": {"code": e.code, "message": e.message}})
        except Exception as e:  # a fault of the stand-in: tell the caller
            self.send_json(500, {"error": {"code": "InternalError", "message": "%s: %s" % (type(e).__name__, e)}})

    def authorize(self):
        auth = self.headers.get("Authorization", "")
        claims = self.tenant.verify(auth[7:]) if auth.lower().startswith("bearer ") else None
        if claims is None or claims.get("typ") == "refresh":
            raise HttpError(401, "AuthenticationFailed", "Authentication failed. The 'Authorization' header is missing or its token is not valid.")
        return claims

    # ---- routing --------------------------------------------------------------------------------
    graph_request = False

    def route(self, method, path, q):
        seg = [s for s in path.split("/") if s]
        low = [s.lower() for s in seg]
        if not seg:
            return self.send_json(200, {"service": "Azure stand-in", "tenant": self.tenant.data["tenant"]["domain"]})
        if low[0] == "common" and len(low) >= 2 and low[1] == "discovery":
            return self.instance_discovery(q)
        if low[0] == "common" and len(low) >= 3 and low[1] == "userrealm":
            return self.user_realm(urllib.parse.unquote(seg[2]))
        if len(low) >= 2 and low[1] == "oauth2" and self.tenant.is_tenant(seg[0]):
            return self.oauth2(method, low[2] if len(low) > 2 else "", q)
        if len(low) >= 2 and low[1] == ".well-known" and self.tenant.is_tenant(seg[0]):
            return self.openid_configuration(seg[0])
        if low[0] == "subscriptions" and "api-version" not in q and self.headers.get("x-ms-version"):
            self.authorize()
            return self.classic_subscriptions()
        if low[0] == "subscriptions":
            self.authorize()
            return self.arm(method, seg, low, q)
        if len(low) >= 2 and low[1] == "services":
            self.authorize()
            return self.classic(method, seg, low, q)
        if low[0] in ("v1.0", "beta") and len(seg) >= 3 and self.tenant.is_tenant(seg[1]):
            seg, low = seg[1:], low[1:]  # Microsoft Graph form: /v1.0/{tenant}/...
        if self.tenant.is_tenant(seg[0]) and len(seg) >= 2:
            self.graph_request = True
            self.authorize()
            return self.graph(seg[1:], q)
        if low[0] == "providers" and len(low) >= 2 and low[1] == "microsoft.authorization":
            self.authorize()
            return self.authorization(method, "", seg[2:], low[2:], q)
        raise HttpError(404, "NotFound", "No stand-in answers %s %s" % (method, path))

    # ---- sign-in --------------------------------------------------------------------------------
    def instance_discovery(self, q):
        host = self.headers.get("Host")
        self.send_json(200, {"tenant_discovery_endpoint": self.base() + "/common/.well-known/openid-configuration",
                             "api-version": "1.1", "metadata": [{"preferred_network": host, "preferred_cache": host, "aliases": [host]}]})

    def user_realm(self, user):
        domain = user.split("@")[-1]
        self.send_json(200, {"ver": "1.0", "account_type": "Managed" if self.tenant.user(user) else "Unknown",
                             "domain_name": domain, "cloud_instance_name": "microsoftonline.com",
                             "cloud_audience_urn": "urn:federation:MicrosoftOnline"})

    def openid_configuration(self, tenant):
        b = self.base() + "/" + tenant
        self.send_json(200, {"authorization_endpoint": b + "/oauth2/authorize", "token_endpoint": b + "/oauth2/token",
                             "issuer": "https://sts.windows.net/%s/" % self.tenant.tenant_id})

    def default_user(self):
        users = self.tenant.data.get("users", [])
        name = self.tenant.data["tenant"].get("signInUser")
        return self.tenant.user(name) if name else (users[0] if users else None)

    def oauth2(self, method, action, q):
        t = self.tenant
        if action == "authorize":
            # The sign-in page of this stand-in signs in the tenant's sign-in user at once and
            # returns to the redirect URI with a code.
            user = self.default_user()
            code = t.sign({"typ": "code", "oid": user["objectId"], "appid": q.get("client_id", ""),
                           "resource": q.get("resource", ""), "exp": int(time.time()) + 600})
            target = q.get("redirect_uri", "urn:ietf:wg:oauth:2.0:oob")
            params = {"code": code, "session_state": str(uuid.uuid4())}
            if "state" in q:
                params["state"] = q["state"]
            self.send_response(302)
            self.send_header("Location", target + ("&" if "?" in target else "?") + urllib.parse.urlencode(params))
            self.send_header("Content-Length", "0")
            self.end_headers()
            return
        if action == "devicecode":
            form = dict(urllib.parse.parse_qsl(self.body().decode())) if method == "POST" else q
            user = self.default_user()
            code = t.sign({"typ": "device", "oid": user["objectId"], "appid": form.get("client_id", ""), "exp": int(time.time()) + 900})
            return self.send_json(200, {"user_code": code[-9:].upper(), "device_code": code, "verification_url": self.base() + "/devicelogin",
                                        "expires_in": "900", "interval": "1", "message": "Signed in by the Azure stand-in."})
        if action != "token" or method != "POST":
            raise HttpError(404, "NotFound", "Unknown sign-in endpoint")
        form = dict(urllib.parse.parse_qsl(self.body().decode()))
        grant, client_id = form.get("grant_type", ""), form.get("client_id", "")
        resource = form.get("resource", "https://management.core.windows.net/")

        def oauth_error(code, text):
            self.send_json(400, {"error": code, "error_description": text, "error_codes": [70000],
                                 "timestamp": iso(now_utc()), "trace_id": str(uuid.uuid4()), "correlation_id": str(uuid.uuid4())})

        if grant == "client_credentials":
            app = next((a for a in t.data.get("applications", []) if a.get("appId", "").lower() == client_id.lower()), None)
            if app is None or (app.get("clientSecret") is not None and form.get("client_secret") != app.get("clientSecret")):
                return oauth_error("invalid_client", "AADSTS70002: Error validating credentials. Invalid client secret is provided.")
            return self.send_json(200, t.issue(resource, client_id, None, scope=""))
        if grant == "password":
            user = t.user(form.get("username", ""))
            if user is None or form.get("password") != user.get("password"):
                return oauth_error("invalid_grant", "AADSTS50126: Invalid username or password.")
            return self.send_json(200, t.issue(resource, client_id, user))
        if grant in ("refresh_token", "authorization_code", "device_code", "urn:ietf:params:oauth:grant-type:device_code"):
            token = form.get("refresh_token") or form.get("code") or form.get("device_code") or ""
            claims = t.verify(token)
            wanted = {"refresh_token": "refresh", "authorization_code": "code"}.get(grant, "device")
            if claims is None or claims.get("typ") != wanted:
                return oauth_error("invalid_grant", "AADSTS70000: The provided grant is invalid or has expired.")
            user = t.user(claims["oid"])
            if user is None:
                return oauth_error("invalid_grant", "AADSTS50034: The user account does not exist.")
            return self.send_json(200, t.issue(resource, client_id or claims.get("appid", ""), user))
        return oauth_error("unsupported_grant_type", "AADSTS70003: The grant type is not supported.")

    # ---- Resource Manager -----------------------------------------------------------------------
    def page(self, items, q, key="value", next_key="nextLink"):
        """One page of a list, with a nextLink carrying $skiptoken when more remain."""
        skip = int(q.get("$skiptoken", "0") or 0)
        top = int(q["$top"]) if q.get("$top") else None
        size = min(self.tenant.page_size, top) if top else self.tenant.page_size
        chunk = items[skip:skip + size]
        out = {key: chunk}
        end = len(items) if top is None else min(len(items), top)
        if skip + size < end:
            params = [(k, v) for k, v in urllib.parse.parse_qsl(self.query_raw, keep_blank_values=True) if k.lower() != "$skiptoken"]
            params.append(("$skiptoken", str(skip + size)))
            out[next_key] = self.base() + urllib.parse.urlsplit(self.path).path + "?" + urllib.parse.urlencode(params)
        return out

    def arm(self, method, seg, low, q):
        t = self.tenant
        if len(seg) == 1:
            return self.send_json(200, self.page([t.arm_subscription(s) for s in t.data.get("subscriptions", [])], q))
        s = t.subscription(seg[1])
        sub = "/subscriptions/" + s["subscriptionId"]
        rest, rlow = seg[2:], low[2:]
        if not rest:
            return self.send_json(200, t.arm_subscription(s))
        if "providers" in rlow and "microsoft.authorization" in rlow:
            i = rlow.index("microsoft.authorization")
            if i > 0 and rlow[i - 1] == "providers" and i + 1 < len(rlow):
                return self.authorization(method, "/" + "/".join(seg[:2 + i - 1]), seg[2 + i + 1:], low[2 + i + 1:], q, s)
        if rlow == ["resources"]:
            return self.generic_list(s, None, q)
        if rlow[0] == "resourcegroups":
            if len(rest) == 1:
                return self.send_json(200, self.page(t.groups(s), q))
            group = t.group(s, rest[1])
            if len(rest) == 2:
                return self.send_json(200, group)
            if rlow[2] == "resources" and len(rest) == 3:
                return self.generic_list(s, group["name"], q)
            if rlow[2] == "deployments":
                return self.deployments(s, group["name"], rest[3:], rlow[3:], q)
            if rlow[2:5] == ["providers", "microsoft.resources", "deployments"]:
                return self.deployments(s, group["name"], rest[5:], rlow[5:], q)
            if rlow[2] == "providers":
                return self.provider_resource(method, s, group["name"], rest[3:], rlow[3:], q)
        if rlow[0] == "providers":
            if len(rest) == 1:
                return self.send_json(200, self.page(s.get("providers", []), q))
            ns = rlow[1]
            if len(rest) == 2:
                for p in s.get("providers", []):
                    if p["namespace"].lower() == ns:
                        return self.send_json(200, p)
                raise HttpError(404, "InvalidResourceNamespace", "The resource namespace '%s' is invalid." % rest[1])
            if ns == "microsoft.insights" and rlow[2:] == ["eventtypes", "management", "values"]:
                return self.events(s, q)
            if ns == "microsoft.compute" and len(rest) == 5 and rlow[2] == "locations" and rlow[4] == "vmsizes":
                sizes = t.data.get("vmSizes", {})
                return self.send_json(200, {"value": sizes.get(rest[3].lower(), sizes.get("*", []))})
            if ns == "microsoft.storage" and rlow[2:] == ["checknameavailability"] and method == "POST":
                name = self.json_body().get("name", "")
                taken = any(r["name"].lower() == name.lower() for r in self.all_resources() if r["type"].lower() == "microsoft.storage/storageaccounts")
                return self.send_json(200, {"nameAvailable": not taken, "reason": "AlreadyExists" if taken else None,
                                            "message": ("The storage account named %s is already taken." % name) if taken else None})
            if ns == "microsoft.commerce" and rlow[2:] == ["usageaggregates"]:
                return self.usage(s, q)
            if ns == "microsoft.commerce" and rlow[2:] == ["ratecard"]:
                return self.send_json(200, s.get("rateCard", {"OfferTerms": [], "Meters": [], "Currency": "USD", "Locale": "en-US", "IsTaxIncluded": False}))
            if len(rest) == 3:
                wanted = (rest[1] + "/" + rest[2]).lower()
                items = [strip_private(self.view(r, False)) for r in s.get("resources", []) if r["type"].lower() == wanted]
                return self.send_json(200, self.page(items, q))
        raise HttpError(404, "NotFound", "No stand-in answers %s /%s" % (method, "/".join(seg)))

    def all_resources(self):
        return [r for s in self.tenant.data.get("subscriptions", []) for r in s.get("resources", [])]

    def view(self, r, expand_instance_view):
        """A resource as Resource Manager shows it: a VM's instance view only on request, and its
        extensions (when it has any) in "resources"."""
        out = copy.deepcopy(r)
        if r["type"].lower() == "microsoft.compute/virtualmachines":
            if not expand_instance_view:
                out.get("properties", {}).pop("instanceView", None)
            extensions = [copy.deepcopy(x) for x in self.all_resources() if x["id"].lower().startswith(r["id"].lower() + "/extensions/")]
            if extensions:
                out["resources"] = extensions
        return out

    def generic_list(self, s, group, q):
        items = []
        clauses = odata_filter(q.get("$filter"))
        for r in s.get("resources", []):
            if r["id"].count("/providers/") != 1 or len(r["id"].split("/providers/")[1].split("/")) != 3:
                continue  # child resources are not listed
            if group and (self.tenant.rg_of(r["id"]) or "").lower() != group.lower():
                continue
            if any(not compare({"resourcetype": r["type"], "name": r["name"], "location": r.get("location")}.get(f.lower(),
                       (r.get("tags") or {}).get(v) if f.lower() == "tagname" else None), op, v) for f, op, v in clauses if f.lower() != "tagname"):
                continue
            items.append({k: r[k] for k in ("id", "name", "type", "location", "tags", "kind", "sku", "plan", "managedBy") if k in r})
        self.send_json(200, self.page(items, q))

    def find(self, s, resource_id):
        for r in s.get("resources", []):
            if r["id"].lower() == resource_id.lower():
                return r
        return None

    def provider_resource(self, method, s, group, rest, rlow, q):
        base = "/subscriptions/%s/resourceGroups/%s/providers/" % (s["subscriptionId"], group)
        if not rest:
            raise HttpError(404, "NotFound", "No provider named")
        tail = rest[1:]
        actions = {"instanceview", "start", "poweroff", "deallocate", "restart", "listkeys"}
        if len(tail) % 2 == 1 and method == "GET" and tail[-1].lower() not in actions:
            # a collection: every resource right under the parent, of that type
            prefix = (base + rest[0] + "/" + "/".join(tail[:-1])).rstrip("/").lower()
            typ = tail[-1].lower()
            items = []
            for r in s.get("resources", []):
                rid = r["id"].lower()
                if rid.startswith(prefix + "/" + typ + "/") and "/" not in rid[len(prefix) + len(typ) + 2:]:
                    items.append(strip_private(self.view(r, False)))
            if not items and typ == "extensions" and tail[:1] and tail[0].lower() == "virtualmachines":
                vm = self.find(s, prefix)
                if vm is None:
                    raise HttpError(404, "ResourceNotFound", "The Resource '%s' was not found." % prefix)
            return self.send_json(200, self.page(items, q))
        # an item, or an item's sub path (instanceView, start, listKeys, ...)
        for cut in range(len(tail) - len(tail) % 2, 1, -2):
            rid = base + rest[0] + "/" + "/".join(tail[:cut])
            r = self.find(s, rid)
            if r is not None:
                return self.resource_action(method, s, r, [x.lower() for x in tail[cut:]], q)
        rid = base + rest[0] + "/" + "/".join(tail)
        if method == "PUT":
            raise HttpError(400, "NotSupported", "The stand-in does not create resources.")
        raise HttpError(404, "ResourceNotFound", "The Resource '%s/%s' under resource group '%s' was not found." % (rest[0], "/".join(tail), group))

    def resource_action(self, method, s, r, sub, q):
        rtype = r["type"].lower()
        if not sub:
            if method == "GET":
                return self.send_json(200, strip_private(self.view(r, q.get("$expand", "").lower() == "instanceview")))
            if method == "DELETE":
                s["resources"] = [x for x in s["resources"] if not x["id"].lower().startswith(r["id"].lower())]
                return self.send_json(200, {"status": "Succeeded", "name": str(uuid.uuid4()), "startTime": iso(now_utc()), "endTime": iso(now_utc())})
            raise HttpError(405, "MethodNotAllowed", "The stand-in does not change resources with %s." % method)
        if rtype == "microsoft.compute/virtualmachines":
            if sub == ["instanceview"] and method == "GET":
                return self.send_json(200, r.get("properties", {}).get("instanceView", {"statuses": []}))
            states = {"start": ("running", "VM running"), "poweroff": ("stopped", "VM stopped"),
                      "deallocate": ("deallocated", "VM deallocated"), "restart": ("running", "VM running")}
            if len(sub) == 1 and sub[0] in states and method == "POST":
                code, display = states[sub[0]]
                view = r.setdefault("properties", {}).setdefault("instanceView", {"statuses": []})
                statuses = [x for x in view.get("statuses", []) if not x.get("code", "").startswith("PowerState/")]
                statuses.append({"code": "PowerState/" + code, "level": "Info", "displayStatus": display})
                view["statuses"] = statuses
                self.log_event(s, r, "Microsoft.Compute/virtualMachines/%s/action" % sub[0])
                return self.send_json(200, {"status": "Succeeded", "name": str(uuid.uuid4()), "startTime": iso(now_utc()), "endTime": iso(now_utc())})
        if rtype == "microsoft.storage/storageaccounts" and sub == ["listkeys"] and method == "POST":
            keys = r.get("_keys", {})
            return self.send_json(200, {"key1": keys.get("key1"), "key2": keys.get("key2"),
                                        "keys": [{"keyName": "key1", "value": keys.get("key1"), "permissions": "Full"},
                                                 {"keyName": "key2", "value": keys.get("key2"), "permissions": "Full"}]})
        raise HttpError(404, "NotFound", "No stand-in answers %s %s/%s" % (method, r["id"], "/".join(sub)))

    def log_event(self, s, r, operation):
        """An action on a resource shows in the activity log, as in Azure."""
        stamp = iso(now_utc())
        s.setdefault("events", []).append({
            "caller": self.tenant.data["tenant"].get("signInUser", ""), "channels": "Operation",
            "correlationId": str(uuid.uuid4()), "eventDataId": str(uuid.uuid4()),
            "eventName": {"value": "EndRequest", "localizedValue": "End request"},
            "category": {"value": "Administrative", "localizedValue": "Administrative"},
            "id": r["id"] + "/events/" + str(uuid.uuid4()), "level": "Informational",
            "resourceGroupName": self.tenant.rg_of(r["id"]),
            "resourceProviderName": {"value": r["type"].split("/")[0], "localizedValue": r["type"].split("/")[0]},
            "resourceId": r["id"], "resourceType": {"value": r["type"], "localizedValue": r["type"]},
            "operationId": str(uuid.uuid4()), "operationName": {"value": operation, "localizedValue": operation},
            "status": {"value": "Succeeded", "localizedValue": "Succeeded"}, "subStatus": {"value": "", "localizedValue": ""},
            "eventTimestamp": stamp, "submissionTimestamp": stamp, "subscriptionId": s["subscriptionId"],
            "tenantId": self.tenant.tenant_id})

    def deployments(self, s, group, rest, rlow, q):
        mine = [d for d in s.get("deployments", []) if (self.tenant.rg_of(d["id"]) or "").lower() == group.lower()]
        if not rest:
            clauses = odata_filter(q.get("$filter"))
            mine = [d for d in mine if all(compare(d.get("properties", {}).get(f), op, v) for f, op, v in clauses)]
            return self.send_json(200, self.page([strip_private(d) for d in mine], q))
        d = next((d for d in mine if d["name"].lower() == rlow[0]), None)
        if d is None:
            raise HttpError(404, "DeploymentNotFound", "Deployment '%s' could not be found." % rest[0])
        if len(rest) == 1:
            return self.send_json(200, strip_private(d))
        if rlow[1:] == ["operations"]:
            return self.send_json(200, self.page(d.get("_operations", []), q))
        raise HttpError(404, "NotFound", "Unknown deployment path")

    def events(self, s, q):
        clauses = odata_filter(q.get("$filter"))
        names = {"eventtimestamp": "eventTimestamp", "resourceid": "resourceId", "resourcegroupname": "resourceGroupName",
                 "resourceuri": "resourceId", "correlationid": "correlationId", "caller": "caller", "status": "status",
                 "resourceprovider": "resourceProviderName", "eventchannels": "channels", "levels": "level"}
        out = []
        for e in s.get("events", []):
            ok = True
            for f, op, v in clauses:
                value = e.get(names.get(f.lower(), f))
                if isinstance(value, dict):
                    value = value.get("value")
                if not compare(value, op, v):
                    ok = False
                    break
            if ok:
                out.append(e)
        out.sort(key=lambda e: e["eventTimestamp"], reverse=True)
        self.send_json(200, self.page(out, q))

    def usage(self, s, q):
        start = parse_time(q["reportedstarttime"]) if q.get("reportedstarttime") else None
        end = parse_time(q["reportedendtime"]) if q.get("reportedendtime") else None
        out = []
        for u in s.get("usageAggregates", []):
            t0 = parse_time(u["properties"]["usageStartTime"])
            if (start is None or t0 >= start) and (end is None or t0 < end):
                out.append(u)
        self.send_json(200, self.page(out, q))

    # ---- role definitions and assignments -------------------------------------------------------
    def authorization(self, method, scope, rest, rlow, q, s=None):
        if s is None:
            raise HttpError(400, "InvalidScope", "A subscription scope is needed.")
        kind = rlow[0] if rlow else ""
        if kind == "roledefinitions":
            defs = s.get("roleDefinitions", [])
            if len(rest) == 1:
                clauses = odata_filter(q.get("$filter"))
                items = [d for d in defs if all(compare(d["properties"].get(f), op, v) for f, op, v in clauses)]
                return self.send_json(200, self.page(items, q))
            d = next((d for d in defs if d["name"].lower() == rlow[1]), None)
            if d is None:
                raise HttpError(404, "RoleDefinitionDoesNotExist", "The specified role definition with ID '%s' does not exist." % rest[1])
            return self.send_json(200, d)
        if kind == "roleassignments":
            assignments = s.setdefault("roleAssignments", [])
            if len(rest) == 1 and method == "GET":
                clauses = odata_filter(q.get("$filter"))
                at_scope = any(f == "atScope" for f, _, _ in clauses)
                here = scope.lower()
                items = []
                for a in assignments:
                    sc = a["properties"]["scope"].lower()
                    above = here == sc or here.startswith(sc.rstrip("/") + "/")
                    below = sc.startswith(here.rstrip("/") + "/")
                    if not (above or (below and not at_scope)):
                        continue
                    if any(f.lower() == "principalid" and not compare(a["properties"]["principalId"], op, v) for f, op, v in clauses):
                        continue
                    items.append(a)
                return self.send_json(200, self.page(items, q))
            if len(rest) == 2:
                rid = (scope + "/providers/Microsoft.Authorization/roleAssignments/" + rest[1])
                found = next((a for a in assignments if a["id"].lower() == rid.lower()), None)
                if method == "GET":
                    if found is None:
                        raise HttpError(404, "RoleAssignmentNotFound", "The role assignment '%s' is not found." % rest[1])
                    return self.send_json(200, found)
                if method == "DELETE":
                    if found is None:
                        return self.send_json(204, {})
                    assignments.remove(found)
                    return self.send_json(200, found)
                if method == "PUT":
                    props = self.json_body().get("properties") or {}
                    role_id, principal = props.get("roleDefinitionId"), props.get("principalId")
                    if not role_id or not principal:
                        raise HttpError(400, "InvalidRoleAssignmentRequest", "roleDefinitionId and principalId are required.")
                    if not any(d["id"].lower() == role_id.lower() or d["name"].lower() == role_id.split("/")[-1].lower() for d in s.get("roleDefinitions", [])):
                        raise HttpError(400, "RoleDefinitionDoesNotExist", "The specified role definition with ID '%s' does not exist." % role_id)
                    if not self.tenant.user(principal) and not any(g["objectId"].lower() == principal.lower() for g in self.tenant.data.get("groups", []) + self.tenant.data.get("servicePrincipals", [])):
                        raise HttpError(400, "PrincipalNotFound", "Principal %s does not exist in the directory %s." % (principal, self.tenant.tenant_id))
                    if found is not None or any(a["properties"]["scope"].lower() == scope.lower() and a["properties"]["principalId"].lower() == principal.lower()
                                                and a["properties"]["roleDefinitionId"].lower() == role_id.lower() for a in assignments):
                        raise HttpError(409, "RoleAssignmentExists", "The role assignment already exists.")
                    caller = self.authorize()
                    a = {"id": rid, "name": rest[1], "type": "Microsoft.Authorization/roleAssignments",
                         "properties": {"roleDefinitionId": role_id, "principalId": principal, "scope": scope,
                                        "createdOn": iso(now_utc()), "updatedOn": iso(now_utc()),
                                        "createdBy": caller.get("oid"), "updatedBy": caller.get("oid")}}
                    assignments.append(a)
                    return self.send_json(201, a)
        if kind == "classicadministrators" and len(rest) == 1:
            return self.send_json(200, self.page(s.get("classicAdministrators", []), q))
        raise HttpError(404, "NotFound", "No stand-in answers %s .../Microsoft.Authorization/%s" % (method, "/".join(rest)))

    # ---- classic Service Management -------------------------------------------------------------
    def classic_subscriptions(self):
        out = []
        for s in self.tenant.data.get("subscriptions", []):
            classic = s.get("classic", {})
            # Every subscription carries its quotas and what it uses of them: the default quotas
            # and the counts of its classic services unless the data gives them.
            c = {"MaximumCoreCount": 20, "MaximumStorageAccounts": 100, "MaximumHostedServices": 20,
                 "MaximumVirtualNetworkSites": 50, "MaximumLocalNetworkSites": 20, "MaximumDnsServers": 9,
                 "CurrentHostedServices": len(classic.get("hostedServices", [])),
                 "CurrentStorageAccounts": len(classic.get("storageServices", [])),
                 "CurrentCoreCount": sum(self.cores(r.get("RoleSize")) for h in classic.get("hostedServices", [])
                                         for d in h.get("Deployments", []) for r in d.get("Roles", []))}
            c.update(classic.get("subscription", {}))
            c.update({"SubscriptionId": s["subscriptionId"], "SubscriptionName": s["displayName"],
                      "SubscriptionStatus": {"Enabled": "Active"}.get(s.get("state", "Enabled"), s.get("state")),
                      "ActiveDirectoryTenantId": self.tenant.tenant_id})
            out.append(c)
        self.send_json(200, {"Subscriptions": out})

    def cores(self, size):
        sizes = self.tenant.data.get("vmSizes", {}).get("*", [])
        return next((x["numberOfCores"] for x in sizes if x["name"] == size), 0)

    def classic(self, method, seg, low, q):
        s = self.tenant.subscription(seg[0])
        c = s.get("classic", {})
        rest, rlow = seg[2:], low[2:]
        if rlow == ["hostedservices"]:
            return self.send_json(200, {"HostedServices": [{k: v for k, v in h.items() if k != "Deployments"} for h in c.get("hostedServices", [])]})
        if rlow[:1] == ["hostedservices"]:
            h = next((h for h in c.get("hostedServices", []) if h["ServiceName"].lower() == rlow[1]), None)
            if h is None:
                raise HttpError(404, "ResourceNotFound", "The hosted service name is invalid.")
            if len(rest) == 2:
                return self.send_json(200, h if q.get("embed-detail", "").lower() == "true" else {k: v for k, v in h.items() if k != "Deployments"})
            if rlow[2] == "certificates":
                return self.send_json(200, {"Certificates": c.get("certificates", {}).get(h["ServiceName"], [])})
            if rlow[2] == "deployments" and len(rest) >= 4:
                d = next((d for d in h.get("Deployments", []) if d["Name"].lower() == rlow[3]), None)
                if d is None:
                    raise HttpError(404, "ResourceNotFound", "No deployment was found.")
                if len(rest) == 4 and method == "GET":
                    return self.send_json(200, d)
                if len(rest) == 7 and rlow[4] == "roleinstances" and rlow[6] == "operations" and method == "POST":
                    return self.role_operation(s, h, d, rlow[5], self.json_body())
                if len(rest) == 6 and rlow[4] == "roles" and method == "DELETE":
                    before = len(d.get("Roles", []))
                    d["Roles"] = [r for r in d.get("Roles", []) if r["RoleName"].lower() != rlow[5]]
                    if len(d["Roles"]) == before:
                        raise HttpError(404, "ResourceNotFound", "The role was not found.")
                    d["RoleInstances"] = [r for r in d.get("RoleInstances", []) if r["RoleName"].lower() != rlow[5]]
                    return self.send_json(200, {"Id": str(uuid.uuid4()), "Status": "Succeeded"})
        if rlow == ["vmimages"]:
            return self.send_json(200, {"Images": c.get("vmImages", [])})
        if rlow == ["images"]:
            return self.send_json(200, {"Images": c.get("osImages", [])})
        if rlow[:1] == ["storageservices"]:
            accounts = c.get("storageServices", [])
            if len(rest) == 1:
                return self.send_json(200, {"StorageAccounts": [{k: v for k, v in a.items() if not k.startswith("_")} for a in accounts]})
            a = next((a for a in accounts if a["Name"].lower() == rlow[1]), None)
            if a is None:
                raise HttpError(404, "ResourceNotFound", "The storage account was not found.")
            if len(rest) == 3 and rlow[2] == "keys":
                keys = a.get("_keys", {})
                return self.send_json(200, {"Uri": a.get("Uri"), "PrimaryKey": keys.get("primary"), "SecondaryKey": keys.get("secondary")})
            return self.send_json(200, {k: v for k, v in a.items() if not k.startswith("_")})
        if rlow == ["networking", "virtualnetwork"]:
            return self.send_json(200, {"VirtualNetworkSites": c.get("virtualNetworkSites", [])})
        if rlow[:2] == ["networking", "networksecuritygroups"]:
            groups = c.get("networkSecurityGroups", [])
            if len(rest) == 2:
                return self.send_json(200, {"NetworkSecurityGroups": [{k: v for k, v in g.items() if k != "Rules"} for g in groups]})
            g = next((g for g in groups if g["Name"].lower() == rlow[2]), None)
            if g is None:
                raise HttpError(404, "ResourceNotFound", "The network security group was not found.")
            full = q.get("detaillevel", "").lower() == "full"
            return self.send_json(200, g if full else {k: v for k, v in g.items() if k != "Rules"})
        if rlow[:2] == ["sqlservers", "servers"]:
            servers = c.get("sqlServers", [])
            parts = ("Databases", "FirewallRules", "Quotas", "RestorableDroppedDatabases")
            if len(rest) == 2:
                return self.send_json(200, {"Servers": [{k: v for k, v in x.items() if k not in parts} for x in servers]})
            x = next((x for x in servers if x["Name"].lower() == rlow[2]), None)
            if x is None:
                raise HttpError(404, "ResourceNotFound", "The server was not found.")
            key = {"databases": "Databases", "firewallrules": "FirewallRules", "serverquotas": "Quotas",
                   "restorabledroppeddatabases": "RestorableDroppedDatabases"}.get(rlow[3] if len(rlow) > 3 else "")
            if key:
                return self.send_json(200, {key: x.get(key, [])})
        raise HttpError(404, "ResourceNotFound", "No stand-in answers %s /%s" % (method, "/".join(seg)))

    def role_operation(self, s, h, d, vm, body):
        inst = next((r for r in d.get("RoleInstances", []) if r["RoleName"].lower() == vm or r.get("InstanceName", "").lower() == vm), None)
        if inst is None:
            raise HttpError(404, "ResourceNotFound", "The role instance was not found.")
        op = body.get("OperationType", "")
        if op in ("StartRoleOperation", "RestartRoleOperation"):
            inst.update({"PowerState": "Started", "InstanceStatus": "ReadyRole"})
        elif op == "ShutdownRoleOperation":
            dealloc = body.get("PostShutdownAction", "Stopped") == "StoppedDeallocated"
            inst.update({"PowerState": "Stopped", "InstanceStatus": "StoppedDeallocated" if dealloc else "StoppedVM"})
        else:
            raise HttpError(400, "BadRequest", "Unknown role operation '%s'." % op)
        return self.send_json(200, {"Id": str(uuid.uuid4()), "Status": "Succeeded"})

    # ---- Graph ----------------------------------------------------------------------------------
    def graph(self, seg, q):
        d = self.tenant.data
        kinds = {"users": ("users", "User"), "groups": ("groups", "Group"), "serviceprincipals": ("servicePrincipals", "ServicePrincipal"),
                 "applications": ("applications", "Application"), "directoryroles": ("directoryRoles", "DirectoryRole")}

        def typed(kind, o):
            out = {k: v for k, v in o.items() if k not in ("password", "memberOf", "clientSecret")}
            out["objectType"] = kinds[kind][1]
            out["odata.type"] = "Microsoft.DirectoryServices." + kinds[kind][1]
            return out

        def everything():
            for kind in kinds:
                for o in d.get(kinds[kind][0], []):
                    yield kind, o

        def by_id(object_id, only=None):
            for kind, o in everything():
                if (only is None or kind == only) and object_id.lower() in (o["objectId"].lower(), o.get("userPrincipalName", "").lower()):
                    return kind, o
            raise HttpError(404, "Request_ResourceNotFound", "Resource '%s' does not exist or one of its queried reference-property objects are not present." % object_id)

        low = [x.lower() for x in seg]
        if low[0] in kinds or low[0] == "directoryobjects":
            only = None if low[0] == "directoryobjects" else low[0]
            if len(seg) == 1 and only:
                items = [typed(only, o) for o in d.get(kinds[only][0], [])]
                return self.send_json(200, self.page(items, q, next_key="odata.nextLink") | {"odata.metadata": self.base() + "/" + d["tenant"]["domain"] + "/$metadata"})
            kind, o = by_id(seg[1], only)
            if len(seg) == 2:
                return self.send_json(200, typed(kind, o))
            if low[2] in ("memberof", "getmembergroups"):
                members = []
                for k2, other in everything():
                    if o["objectId"] in other.get("members", []):
                        members.append(typed(k2, other))
                return self.send_json(200, {"value": members})
        if low[0] == "me":
            claims = self.authorize()
            kind, o = by_id(claims.get("oid", ""), "users")
            return self.send_json(200, typed(kind, o))
        if low[0] in ("tenantdetails", "organization"):
            return self.send_json(200, {"value": [{"objectId": self.tenant.tenant_id, "id": self.tenant.tenant_id, "displayName": d["tenant"].get("displayName", ""),
                                                   "verifiedDomains": [{"name": x, "default": i == 0} for i, x in enumerate(self.tenant.domains)]}]})
        raise HttpError(404, "Request_ResourceNotFound", "Unknown Graph path")


# ---- storage services -------------------------------------------------------------------------
# Offsets from the storage port, laid out as the storage emulator lays them out (blob, queue,
# table, file).
STORAGE_SERVICES = {"blob": 0, "queue": 1, "table": 2, "file": 3}
STORAGE_PAGE = 5000


def http_date(text):
    return email.utils.format_datetime(parse_time(text), usegmt=True)


def etag(*parts):
    return '"0x8D%s"' % hashlib.sha1("|".join(str(p) for p in parts).encode()).hexdigest()[:13].upper()


def esc(value):
    return xml.sax.saxutils.escape(str(value))


def parent_of(path):
    return path.rsplit("/", 1)[0] if "/" in path else ""


class StorageHandler(BaseHTTPRequestHandler):
    """The blob, queue and file services of the tenant's storage accounts (the "_storage" part of
    a storage account in the data file), on plain HTTP, one port per service, path-style:
    /{account}/{container}/{blob}, /{account}/{queue}/messages, /{account}/{share}/{path}.
    A request must carry a Shared Key Authorization header for the account (its signature is not
    checked). Answers are XML, as the storage services send them."""
    server_version = "AzureStandIn-Storage/1.0"
    protocol_version = "HTTP/1.1"
    log_message = Handler.log_message

    def do_GET(self):
        self.dispatch(False)

    def do_HEAD(self):
        self.dispatch(True)

    def dispatch(self, head):
        self.head = head
        url = urllib.parse.urlsplit(self.path)
        parts = [urllib.parse.unquote(x) for x in url.path.split("/")[1:]]
        while parts and not parts[-1]:
            parts.pop()
        q = {k.lower(): v[-1] for k, v in urllib.parse.parse_qs(url.query, keep_blank_values=True).items()}
        try:
            with self.server.tenant.lock:
                self.account, store = self.find_account(parts[0] if parts else "")
                auth = self.headers.get("Authorization", "")
                if not re.match(r"^SharedKey(Lite)? %s:\S+$" % re.escape(self.account), auth, re.I):
                    raise HttpError(403, "AuthenticationFailed", "Server failed to authenticate the request. Make sure the value of Authorization header is formed correctly including the signature.")
                getattr(self, self.server.service)(store, parts[1:], q)
        except HttpError as e:
            self.send_xml(e.status, "<Error><Code>%s</Code><Message>%s</Message></Error>" % (esc(e.code), esc(e.message)), {"x-ms-error-code": e.code})
        except Exception as e:  # a fault of the stand-in: tell the caller
            self.send_xml(500, "<Error><Code>InternalError</Code><Message>%s</Message></Error>" % esc("%s: %s" % (type(e).__name__, e)))

    def find_account(self, name):
        for s in self.server.tenant.data.get("subscriptions", []):
            accounts = [(r["name"], r) for r in s.get("resources", []) if r["type"].lower() == "microsoft.storage/storageaccounts"]
            accounts += [(a["Name"], a) for a in s.get("classic", {}).get("storageServices", [])]
            for n, a in accounts:
                if n.lower() == name.lower():
                    return n, a.get("_storage", {})
        raise HttpError(404, "ResourceNotFound", "The specified resource does not exist.")

    def send_xml(self, status, body, headers=None):
        data = ('<?xml version="1.0" encoding="utf-8"?>' + body).encode() if body else b""
        out = {"Content-Length": str(len(data)), "x-ms-request-id": str(uuid.uuid4()),
               "x-ms-version": self.headers.get("x-ms-version", "2018-03-28")}
        if data:
            out["Content-Type"] = "application/xml"
        out.update(headers or {})
        self.send_response(status)
        for k, v in out.items():
            self.send_header(k, v)
        self.end_headers()
        if data and not self.head:
            self.wfile.write(data)

    def endpoint(self):
        return "http://%s/%s/" % (self.headers.get("Host"), self.account)

    @staticmethod
    def named(items, name, code, what):
        for i in items:
            if i["name"] == name:
                return i
        raise HttpError(404, code, "The specified %s does not exist." % what)

    @staticmethod
    def unsupported():
        raise HttpError(501, "NotImplemented", "The stand-in does not answer this storage request.")

    def enumeration(self, entries, q, attributes=""):
        """One page of (name, xml) entries, after marker, at most maxresults, and its NextMarker."""
        entries = sorted(entries, key=lambda e: e[0])
        if q.get("marker"):
            entries = [e for e in entries if e[0] >= q["marker"]]
        size = int(q.get("maxresults") or STORAGE_PAGE)
        head = "".join("<%s>%s</%s>" % (t, esc(q[k]), t) for k, t in (("prefix", "Prefix"), ("marker", "Marker"), ("maxresults", "MaxResults"), ("delimiter", "Delimiter")) if q.get(k))
        return ('<EnumerationResults ServiceEndpoint="%s"%s>%s' % (esc(self.endpoint()), attributes, head),
                "".join(x for _, x in entries[:size]), ("<NextMarker>%s</NextMarker>" % esc(entries[size][0]) if len(entries) > size else "<NextMarker />") + "</EnumerationResults>")

    def listing(self, outer, entries, q, attributes=""):
        start, body, end = self.enumeration(entries, q, attributes)
        self.send_xml(200, "%s<%s>%s</%s>%s" % (start, outer, body, outer, end))

    # ---- blob ---------------------------------------------------------------------------------------
    def blob(self, store, rest, q):
        containers = store.get("containers", [])
        if not rest and q.get("comp") == "list":
            return self.listing("Containers", [(c["name"], "<Container><Name>%s</Name><Properties><Last-Modified>%s</Last-Modified><Etag>%s</Etag><LeaseStatus>unlocked</LeaseStatus><LeaseState>available</LeaseState>%s</Properties></Container>" % (
                esc(c["name"]), http_date(c["lastModified"]), etag(c["name"], c["lastModified"]),
                "<PublicAccess>%s</PublicAccess>" % c["publicAccess"] if c.get("publicAccess") else ""))
                for c in containers if c["name"].startswith(q.get("prefix", ""))], q)
        if not rest or q.get("restype") != "container" or len(rest) != 1:
            self.unsupported()
        c = self.named(containers, rest[0], "ContainerNotFound", "container")
        if q.get("comp") == "acl":
            headers = {"Last-Modified": http_date(c["lastModified"]), "ETag": etag(c["name"], c["lastModified"])}
            if c.get("publicAccess"):
                headers["x-ms-blob-public-access"] = c["publicAccess"]
            policies = "".join("<SignedIdentifier><Id>%s</Id><AccessPolicy>%s%s<Permission>%s</Permission></AccessPolicy></SignedIdentifier>" % (
                esc(p["id"]), "<Start>%s</Start>" % p["start"] if p.get("start") else "", "<Expiry>%s</Expiry>" % p["expiry"] if p.get("expiry") else "", esc(p["permission"]))
                for p in c.get("policies", []))
            return self.send_xml(200, "<SignedIdentifiers>%s</SignedIdentifiers>" % policies, headers)
        if q.get("comp") == "list":
            prefix, delimiter = q.get("prefix", ""), q.get("delimiter", "")
            entries, prefixes = [], set()
            for b in c.get("blobs", []):
                if not b["name"].startswith(prefix):
                    continue
                below = b["name"][len(prefix):]
                if delimiter and delimiter in below:
                    p = prefix + below[:below.index(delimiter) + len(delimiter)]
                    if p not in prefixes:
                        prefixes.add(p)
                        entries.append((p, "<BlobPrefix><Name>%s</Name></BlobPrefix>" % esc(p)))
                    continue
                kind = b.get("type", "BlockBlob")
                entries.append((b["name"], "<Blob><Name>%s</Name><Properties><Creation-Time>%s</Creation-Time><Last-Modified>%s</Last-Modified><Etag>%s</Etag>"
                                "<Content-Length>%d</Content-Length><Content-Type>%s</Content-Type><Content-Encoding /><Content-Language /><Content-MD5 /><Cache-Control /><Content-Disposition />%s"
                                "<BlobType>%s</BlobType><LeaseStatus>unlocked</LeaseStatus><LeaseState>available</LeaseState><ServerEncrypted>true</ServerEncrypted></Properties></Blob>" % (
                    esc(b["name"]), http_date(b.get("created", b["lastModified"])), http_date(b["lastModified"]), etag(c["name"], b["name"], b["lastModified"]),
                    b.get("size", 0), esc(b.get("contentType", "application/octet-stream")),
                    "<x-ms-blob-sequence-number>0</x-ms-blob-sequence-number>" if kind == "PageBlob" else "", kind)))
            return self.listing("Blobs", entries, q, ' ContainerName="%s"' % esc(c["name"]))
        self.unsupported()

    # ---- queue --------------------------------------------------------------------------------------
    def queue(self, store, rest, q):
        queues = store.get("queues", [])
        if not rest and q.get("comp") == "list":
            return self.listing("Queues", [(x["name"], "<Queue><Name>%s</Name></Queue>" % esc(x["name"]))
                                           for x in queues if x["name"].startswith(q.get("prefix", ""))], q)
        if not rest:
            self.unsupported()
        x = self.named(queues, rest[0], "QueueNotFound", "queue")
        now = now_utc()
        live = [(m, parse_time(m["inserted"]) + datetime.timedelta(seconds=m.get("timeToLiveSeconds", 7 * 24 * 3600))) for m in x.get("messages", [])]
        live = [(m, expires) for m, expires in live if expires > now]
        if len(rest) == 1 and q.get("comp") == "metadata":
            return self.send_xml(200, "", {"x-ms-approximate-messages-count": str(len(live))})
        if len(rest) == 2 and rest[1] == "messages" and q.get("peekonly", "").lower() == "true":
            count = int(q.get("numofmessages") or 1)
            if not 1 <= count <= 32:
                raise HttpError(400, "OutOfRangeQueryParameterValue", "One of the query parameters specified in the request URI is outside the permissible range.")
            return self.send_xml(200, "<QueueMessagesList>%s</QueueMessagesList>" % "".join(
                "<QueueMessage><MessageId>%s</MessageId><InsertionTime>%s</InsertionTime><ExpirationTime>%s</ExpirationTime><DequeueCount>%d</DequeueCount><MessageText>%s</MessageText></QueueMessage>" % (
                    esc(m["id"]), http_date(m["inserted"]), email.utils.format_datetime(expires, usegmt=True), m.get("dequeueCount", 0),
                    base64.b64encode(m["text"].encode()).decode()) for m, expires in live[:count]))
        self.unsupported()

    # ---- table --------------------------------------------------------------------------------------
    def table(self, store, rest, q):
        """The entities of a table, as a query without a filter reads them (JSON, minimal metadata);
        a property holding a time is sent with its Edm.DateTime annotation."""
        if len(rest) != 1 or q.get("$filter"):
            self.unsupported()
        name = rest[0][:-2] if rest[0].endswith("()") else rest[0]
        t = self.named(store.get("tables", []), name, "TableNotFound", "table")
        values = []
        for e in t.get("entities", []):
            out = {"odata.etag": "W/\"datetime'%s'\"" % urllib.parse.quote(e.get("TIMESTAMP", iso(now_utc()))),
                   "PartitionKey": e["PartitionKey"], "RowKey": e["RowKey"], "Timestamp": e.get("TIMESTAMP", iso(now_utc()))}
            for k, v in e.items():
                if k not in ("PartitionKey", "RowKey"):
                    out[k] = v
                    if isinstance(v, str) and re.match(r"^\d{4}-\d{2}-\d{2}T", v):
                        out[k + "@odata.type"] = "Edm.DateTime"
            values.append(out)
        body = json.dumps({"odata.metadata": self.endpoint() + "$metadata#" + t["name"], "value": values}).encode()
        self.send_response(200)
        for k, v in {"Content-Type": "application/json;odata=minimalmetadata;streaming=true;charset=utf-8", "Content-Length": str(len(body)),
                     "x-ms-request-id": str(uuid.uuid4()), "x-ms-version": self.headers.get("x-ms-version", "2018-03-28")}.items():
            self.send_header(k, v)
        self.end_headers()
        if not self.head:
            self.wfile.write(body)

    # ---- file ---------------------------------------------------------------------------------------
    def file(self, store, rest, q):
        shares = store.get("shares", [])
        if not rest and q.get("comp") == "list":
            return self.listing("Shares", [(x["name"], "<Share><Name>%s</Name><Properties><Last-Modified>%s</Last-Modified><Etag>%s</Etag><Quota>%d</Quota></Properties></Share>" % (
                esc(x["name"]), http_date(x["lastModified"]), etag(x["name"], x["lastModified"]), x.get("quota", 5120)))
                for x in shares if x["name"].startswith(q.get("prefix", ""))], q)
        if not rest:
            self.unsupported()
        share = self.named(shares, rest[0], "ShareNotFound", "share")
        path = "/".join(rest[1:])
        files = {f["path"]: f for f in share.get("files", [])}
        dirs = {d["path"]: d for d in share.get("directories", [])}
        for f in files:  # the folders a file lies in
            d = parent_of(f)
            while d and d not in dirs:
                dirs[d] = {"path": d, "lastModified": share["lastModified"]}
                d = parent_of(d)
        restype = q.get("restype")
        if not path and restype == "share" and "comp" not in q:
            return self.send_xml(200, "", {"Last-Modified": http_date(share["lastModified"]), "ETag": etag(share["name"], share["lastModified"]),
                                           "x-ms-share-quota": str(share.get("quota", 5120))})
        if restype == "directory":
            if path and path not in dirs:
                raise HttpError(404, "ResourceNotFound", "The specified resource does not exist.")
            if q.get("comp") == "list":
                entries = [(d.rsplit("/", 1)[-1], "<Directory><Name>%s</Name><Properties /></Directory>" % esc(d.rsplit("/", 1)[-1])) for d in dirs if parent_of(d) == path]
                entries += [(f.rsplit("/", 1)[-1], "<File><Name>%s</Name><Properties><Content-Length>%d</Content-Length></Properties></File>" % (esc(f.rsplit("/", 1)[-1]), files[f].get("size", 0)))
                            for f in files if parent_of(f) == path]
                start, body, end = self.enumeration(entries, q, ' ShareName="%s" DirectoryPath="%s"' % (esc(share["name"]), esc(path)))
                return self.send_xml(200, "%s<Entries>%s</Entries>%s" % (start, body, end))
            if "comp" not in q:
                changed = dirs[path]["lastModified"] if path else share["lastModified"]
                return self.send_xml(200, "", {"Last-Modified": http_date(changed), "ETag": etag(share["name"], path, changed), "x-ms-server-encrypted": "true"})
        if path and restype is None and not q and self.head:
            f = files.get(path)
            if f is None:
                raise HttpError(404, "ResourceNotFound", "The specified resource does not exist.")
            return self.send_xml(200, "", {"Content-Length": str(f.get("size", 0)), "Content-Type": f.get("contentType", "application/octet-stream"),
                                           "Last-Modified": http_date(f["lastModified"]), "ETag": etag(share["name"], path, f["lastModified"]),
                                           "x-ms-type": "File", "x-ms-server-encrypted": "true"})
        self.unsupported()


def main():
    p = argparse.ArgumentParser(description=__doc__)
    here = os.path.dirname(os.path.abspath(__file__))
    p.add_argument("--port", type=int, default=44321)
    p.add_argument("--storage-port", type=int, default=44322, help="blob service port; queue +1, table +2, file +3 (plain HTTP)")
    p.add_argument("--data", default=os.path.join(here, "data"))
    p.add_argument("--state", required=True, help="folder with cert.pem, key.pem and the token signing secret")
    args = p.parse_args()
    secret_file = os.path.join(args.state, "signing.key")
    if not os.path.exists(secret_file):
        with open(secret_file, "wb") as f:
            f.write(os.urandom(32))
    with open(secret_file, "rb") as f:
        secret = f.read()
    server = ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    server.daemon_threads = True
    server.tenant = Tenant(args.data, secret)
    for service, offset in STORAGE_SERVICES.items():
        storage = ThreadingHTTPServer(("127.0.0.1", args.storage_port + offset), StorageHandler)
        storage.daemon_threads, storage.tenant, storage.service = True, server.tenant, service
        threading.Thread(target=storage.serve_forever, daemon=True).start()
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(os.path.join(args.state, "cert.pem"), os.path.join(args.state, "key.pem"))
    server.socket = context.wrap_socket(server.socket, server_side=True)
    print("Azure stand-in on https://127.0.0.1:%d/, storage on http://127.0.0.1:%d/" % (args.port, args.storage_port), flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
